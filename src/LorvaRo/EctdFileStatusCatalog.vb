''' <summary>
''' Defines the status vocabulary: a structure holding a system code and a badge, a split form of a
''' system code, and a catalog of the allowed inclusion, operation and badge codes. A system code is
''' an inclusion code, optionally followed by a dash and an operation code. The catalog normalizes
''' and validates such codes, lists every canonical combination, and maps codes to localization keys
''' and English descriptions. Matching ignores case and surrounding spaces because input is trimmed
''' and upper-cased first, and unknown input yields empty strings or blank parts rather than an
''' exception.
''' </summary>
Public Structure EctdFileStatusInfo
    ''' <summary>
    ''' Holds either dash-joined inclusion and operation codes or an inclusion code alone; a default
    ''' instance holds Nothing.
    ''' </summary>
    Public Property SystemCode As String
    Public Property UIBadge As String
End Structure

Public NotInheritable Class EctdFileStatusCodeParts
    Public Property InclusionCode As String = ""
    Public Property OperationCode As String = ""

    ''' <summary>
    ''' Only the inclusion code decides validity. Because ParseSystemCode returns a blank instance
    ''' on any failure, false means the code did not parse.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(InclusionCode)
        End Get
    End Property
End Class

Public NotInheritable Class EctdFileStatusCodeCatalog
    Private Shared ReadOnly InclusionCodeValues As String() = {"NT", "RT", "NE", "RE", "NJ", "RJ", "AN", "AR"}
    ''' <summary>
    ''' RT and RE also appear as inclusion codes, so what such a code means depends on which side of
    ''' the dash it sits.
    ''' </summary>
    Private Shared ReadOnly OperationCodeValues As String() = {"DT", "DE", "RT", "RE", "DX", "RX"}
    ''' <summary>
    ''' Badges include every inclusion code plus the status-only badges; DX and RX are operation
    ''' codes but not badges.
    ''' </summary>
    Private Shared ReadOnly BadgeCodeValues As String() = {"NT", "RT", "NE", "RE", "NJ", "RJ", "AN", "AR", "AP", "TD", "ED", "TR", "ER", "DE", "XD", "XR"}

    Private Shared ReadOnly InclusionCodes As New HashSet(Of String)(InclusionCodeValues, StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly OperationCodes As New HashSet(Of String)(OperationCodeValues, StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly BadgeCodes As New HashSet(Of String)(BadgeCodeValues, StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    Public Shared Function GetInclusionCodes() As IReadOnlyList(Of String)
        Return InclusionCodeValues
    End Function

    Public Shared Function GetOperationCodes() As IReadOnlyList(Of String)
        Return OperationCodeValues
    End Function

    Public Shared Function GetBadgeCodes() As IReadOnlyList(Of String)
        Return BadgeCodeValues
    End Function

    ''' <summary>
    ''' Yields the 8 inclusion codes alone, followed by 8 × 6 = 48 dash combinations, for 56 entries
    ''' in inclusion order.
    ''' </summary>
    Public Shared Function GetCanonicalSystemCodes() As IReadOnlyList(Of String)
        Dim result As New List(Of String)(InclusionCodeValues)
        For Each inclusionCode In InclusionCodeValues
            For Each operationCode In OperationCodeValues
                result.Add(inclusionCode & "-" & operationCode)
            Next
        Next
        Return result
    End Function

    Public Shared Function ParseSystemCode(systemCode As String) As EctdFileStatusCodeParts
        Dim normalizedCode = NormalizeSystemCode(systemCode)
        If String.IsNullOrWhiteSpace(normalizedCode) Then
            Return New EctdFileStatusCodeParts()
        End If

        ' One or two segments are accepted. "ne-rt" normalizes to "NE-RT" and parses, while
        ' "NE-RT-DE" or "XX-DE" yields blank parts.
        Dim parts = normalizedCode.Split("-"c)
        If parts.Length < 1 OrElse parts.Length > 2 OrElse Not InclusionCodes.Contains(parts(0)) Then
            Return New EctdFileStatusCodeParts()
        End If
        If parts.Length = 2 AndAlso Not OperationCodes.Contains(parts(1)) Then
            Return New EctdFileStatusCodeParts()
        End If

        ' The parts keep the upper-case spelling from normalization.
        Return New EctdFileStatusCodeParts() With {
            .InclusionCode = parts(0),
            .OperationCode = If(parts.Length = 2, parts(1), "")
        }
    End Function

    Public Shared Function IsKnownBadge(uiBadge As String) As Boolean
        Return BadgeCodes.Contains(NormalizeBadge(uiBadge))
    End Function

    Public Shared Function NormalizeSystemCode(systemCode As String) As String
        ' Trims and upper-cases the code, then rewrites an AN or AR code ending in XD or XR to the
        ' matching operation code DX or RX; every other code passes through unchanged.
        Dim normalizedCode = If(systemCode, "").Trim().ToUpperInvariant()
        Select Case normalizedCode
            Case "AN-XD"
                Return "AN-DX"
            Case "AR-XD"
                Return "AR-DX"
            Case "AN-XR"
                Return "AN-RX"
            Case "AR-XR"
                Return "AR-RX"
            Case Else
                Return normalizedCode
        End Select
    End Function

    Public Shared Function NormalizeBadge(uiBadge As String) As String
        Return If(uiBadge, "").Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Returns "" for unknown badges. A badge RE whose system code carries an operation part gets
    ''' its own key: "NE-RE" gives "file_status.badge.re_excluded", while "RE" alone gives
    ''' "file_status.badge.re". The calculator emits badge RE in both situations.
    ''' </summary>
    Public Shared Function GetBadgeLocalizationKey(uiBadge As String, systemCode As String) As String
        Dim normalizedBadge = NormalizeBadge(uiBadge)
        If Not IsKnownBadge(normalizedBadge) Then Return ""

        Dim parts = ParseSystemCode(systemCode)
        If normalizedBadge = "RE" AndAlso parts.IsValid AndAlso Not String.IsNullOrWhiteSpace(parts.OperationCode) Then
            Return "file_status.badge.re_excluded"
        End If

        Return "file_status.badge." & normalizedBadge.ToLowerInvariant()
    End Function

    Public Shared Function GetInclusionLocalizationKey(inclusionCode As String) As String
        ' NormalizeBadge only trims and upper-cases here, so no XD or XR remapping happens.
        Dim normalizedCode = NormalizeBadge(inclusionCode)
        If Not InclusionCodes.Contains(normalizedCode) Then Return ""
        Return "file_status.inclusion." & normalizedCode.ToLowerInvariant()
    End Function

    Public Shared Function GetOperationLocalizationKey(operationCode As String) As String
        Dim normalizedCode = NormalizeBadge(operationCode)
        If Not OperationCodes.Contains(normalizedCode) Then Return ""
        Return "file_status.operation." & normalizedCode.ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Unlike the localization key, this makes no IsKnownBadge check; unknown badges simply fall
    ''' through to an empty string. The RE special case follows the same rule as
    ''' GetBadgeLocalizationKey.
    ''' </summary>
    Public Shared Function GetEnglishBadgeDescription(uiBadge As String, Optional systemCode As String = "") As String
        Dim normalizedBadge = NormalizeBadge(uiBadge)
        Dim parts = ParseSystemCode(systemCode)
        If normalizedBadge = "RE" AndAlso parts.IsValid AndAlso Not String.IsNullOrWhiteSpace(parts.OperationCode) Then
            Return "Excluded by replacement, sequence N0-III"
        End If

        Select Case normalizedBadge
            Case "NT" : Return "New file, sequence N0/I"
            Case "RT" : Return "Replacement file, sequence N0/I"
            Case "NE" : Return "New file, sequence II/III"
            Case "RE" : Return "Replacement file, sequence II/III"
            Case "NJ" : Return "New file from rejected sequence IV"
            Case "RJ" : Return "Replacement file from rejected sequence IV"
            Case "AN" : Return "New file from approved sequence V"
            Case "AR" : Return "Replacement file from approved sequence V"
            Case "AP" : Return "Active file"
            Case "TD" : Return "Pending deletion, sequence N0/I"
            Case "ED" : Return "Pending deletion, sequence II/III"
            Case "TR" : Return "Pending replacement, sequence N0/I"
            Case "ER" : Return "Pending replacement, sequence II/III"
            Case "DE" : Return "Excluded by deletion, sequence N0-III"
            Case "XD" : Return "Excluded by approved deletion"
            Case "XR" : Return "Excluded by approved replacement"
            Case Else : Return ""
        End Select
    End Function

    Public Shared Function GetEnglishInclusionDescription(inclusionCode As String) As String
        Select Case NormalizeBadge(inclusionCode)
            Case "NT" : Return "new file, sequence N0/I"
            Case "RT" : Return "replacement file, sequence N0/I"
            Case "NE" : Return "new file, sequence II/III"
            Case "RE" : Return "replacement file, sequence II/III"
            Case "NJ" : Return "new file from rejected sequence IV"
            Case "RJ" : Return "replacement file from rejected sequence IV"
            Case "AN" : Return "new file from approved sequence V"
            Case "AR" : Return "replacement file from approved sequence V"
            Case Else : Return ""
        End Select
    End Function

    Public Shared Function GetEnglishOperationDescription(operationCode As String) As String
        Select Case NormalizeBadge(operationCode)
            Case "DT" : Return "deletion, sequence N0/I"
            Case "DE" : Return "deletion, sequence II/III"
            Case "RT" : Return "replacement, sequence N0/I"
            Case "RE" : Return "replacement, sequence II/III"
            Case "DX" : Return "approved deletion, sequence V"
            Case "RX" : Return "approved replacement, sequence V"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns "" for unparsable codes and the inclusion text alone when there is no operation;
    ''' otherwise it joins both with "; ". For example, "an-xd" normalizes to "AN-DX" and gives "new
    ''' file from approved sequence V; approved deletion, sequence V".
    ''' </summary>
    Public Shared Function GetEnglishSystemDescription(systemCode As String) As String
        Dim parts = ParseSystemCode(systemCode)
        If Not parts.IsValid Then Return ""

        Dim inclusionDescription = GetEnglishInclusionDescription(parts.InclusionCode)
        If String.IsNullOrWhiteSpace(parts.OperationCode) Then Return inclusionDescription

        Dim operationDescription = GetEnglishOperationDescription(parts.OperationCode)
        If String.IsNullOrWhiteSpace(operationDescription) Then Return ""
        Return inclusionDescription & "; " & operationDescription
    End Function
End Class
