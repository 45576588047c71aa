''' <summary>
''' Owns the projection between the two dossier override columns and the
''' single dot-map string exposed to the rendering engine.
''' </summary>
Public NotInheritable Class RegulatoryAttributeTextPolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Joins with ", " only when both parts are non-empty, with null counted as empty: ("A", null)
    ''' gives "A" and ("A", "B") gives "A, B".
    ''' </summary>
    Public Shared Function Combine(primary As String, manufacturer As String) As String
        primary = If(primary, "")
        manufacturer = If(manufacturer, "")
        If primary.Length = 0 Then Return manufacturer
        If manufacturer.Length = 0 Then Return primary
        Return primary & ", " & manufacturer
    End Function

    ''' <summary>
    ''' True when value, with null read as empty, is exactly what Combine produces from the split; a
    ''' null split never matches.
    ''' </summary>
    Public Shared Function Reproduces(value As String, split As RegulatoryAttributeSplit) As Boolean
        If split Is Nothing Then Return False
        Return String.Equals(If(value, ""), Combine(split.Primary, split.Manufacturer), StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Maps an edited display string back to the two columns, using the current columns as hints.
    ''' Exactly one candidate is used; two or more return Nothing as ambiguous.
    ''' </summary>
    Public Shared Function Resolve(request As RegulatoryAttributeSplitRequest) As RegulatoryAttributeSplit
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        Dim value = If(request.Value, "")
        Dim currentPrimary = If(request.CurrentPrimary, "")
        Dim currentManufacturer = If(request.CurrentManufacturer, "")

        ' Unchanged text keeps the current columns as they are, even where a different split would
        ' also reproduce it.
        If String.Equals(value, Combine(currentPrimary, currentManufacturer), StringComparison.Ordinal) Then
            Return New RegulatoryAttributeSplit() With {
                .Primary = currentPrimary,
                .Manufacturer = currentManufacturer
            }
        End If

        If value.Length = 0 Then Return New RegulatoryAttributeSplit()

        Dim candidates As New List(Of RegulatoryAttributeSplit)()
        ' The whole value may match one current column by trimmed text, and then goes to that
        ' column alone.
        If currentPrimary.Length > 0 AndAlso SameHint(value, currentPrimary) Then
            candidates.Add(New RegulatoryAttributeSplit() With {.Primary = value})
        End If
        If currentManufacturer.Length > 0 AndAlso SameHint(value, currentManufacturer) Then
            candidates.Add(New RegulatoryAttributeSplit() With {.Manufacturer = value})
        End If

        ' ", " is a dropdown display label, not a literal mandatory
        ' separator. A legitimate single label may contain the same
        ' punctuation, so only the semantic boundary supported by existing
        ' controls may assign particular text to a dossier column.
        Dim separatorIndex = value.IndexOf(", ", StringComparison.Ordinal)
        Dim hasSeparator = separatorIndex >= 0
        ' Each ", " occurrence is tried as the boundary; a split counts only if both sides are
        ' non-empty and one side matches its current column. For "A, B, C" with current primary
        ' "A" and no manufacturer, only the first boundary qualifies, giving Primary "A" and
        ' Manufacturer "B, C".
        Do While separatorIndex >= 0
            Dim primary = value.Substring(0, separatorIndex)
            Dim manufacturer = value.Substring(separatorIndex + 2)
            If primary.Length > 0 AndAlso manufacturer.Length > 0 AndAlso
                    (SameHint(primary, currentPrimary) OrElse SameHint(manufacturer, currentManufacturer)) Then
                candidates.Add(New RegulatoryAttributeSplit() With {
                    .Primary = primary,
                    .Manufacturer = manufacturer
                })
            End If
            separatorIndex = value.IndexOf(", ", separatorIndex + 2, StringComparison.Ordinal)
        Loop

        If candidates.Count = 1 Then Return candidates(0)
        If candidates.Count > 1 Then Return Nothing
        ' With no candidate, text without any separator goes wholly to Primary only when no
        ' manufacturer is currently set.
        If Not hasSeparator AndAlso currentManufacturer.Length = 0 Then
            Return New RegulatoryAttributeSplit() With {.Primary = value}
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A blank hint never matches; otherwise both sides are trimmed and compared ordinally.
    ''' </summary>
    Private Shared Function SameHint(value As String, hint As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(hint) AndAlso
               String.Equals(value.Trim(), hint.Trim(), StringComparison.Ordinal)
    End Function
End Class

Public NotInheritable Class RegulatoryAttributeSplitRequest
    Public Property Value As String = ""
    Public Property CurrentPrimary As String = ""
    Public Property CurrentManufacturer As String = ""
    Public Property SourceBranchId As String = ""
End Class

Public NotInheritable Class RegulatoryAttributeSplit
    Public Property Primary As String = ""
    Public Property Manufacturer As String = ""
End Class
