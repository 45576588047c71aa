''' <summary>
''' Defines which typed characters are accepted in the properties form and which
''' characters are reported back to the user as not allowed in the latest input.
''' </summary>
Public NotInheritable Class DossierPropertiesInputPolicy
    ''' <summary>
    ''' Includes typographic dashes and quotes alongside the ASCII ones.
    ''' </summary>
    Private Const AllowedPunctuation As String = ",.-–—_()+%&'’«»№×®™"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Determines whether a typed character is part of the properties form alphabet.
    ''' </summary>
    Public Shared Function IsAllowedCharacter(value As Char) As Boolean
        ' Letters and digits of any script pass. Of whitespace, only the plain space passes, so
        ' tabs and line breaks are reported.
        Return Char.IsLetterOrDigit(value) OrElse value = " "c OrElse AllowedPunctuation.IndexOf(value) >= 0
    End Function

    ''' <summary>
    ''' Determines whether a string contains one or more unsupported characters.
    ''' </summary>
    Public Shared Function ContainsDisallowedCharacters(value As String) As Boolean
        If String.IsNullOrEmpty(value) Then Return False
        Return value.Any(Function(character As Char) Not IsAllowedCharacter(character))
    End Function

    ''' <summary>
    ''' Returns the unsupported characters present in a string without duplicates.
    ''' </summary>
    Public Shared Function GetDisallowedCharacters(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Dim disallowed As New Text.StringBuilder()
        For Each character In value
            ' Each disallowed character is listed once, in first-seen order: "a#b#$" gives "#$".
            If Not IsAllowedCharacter(character) AndAlso disallowed.ToString().IndexOf(character) < 0 Then disallowed.Append(character)
        Next
        Return disallowed.ToString()
    End Function
End Class
