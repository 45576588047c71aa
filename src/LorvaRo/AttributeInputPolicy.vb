Imports System.Linq
Imports System.Text

''' <summary>
''' Описывает правило ввода значений атрибутов и выявляет допустимые спецсимволы.
''' </summary>
Public NotInheritable Class AttributeInputPolicy

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Проверяет, допустимо ли указанный символ в значении атрибута.
    ''' </summary>
    Public Shared Function IsAllowedCharacter(value As Char) As Boolean
        ' Char.IsLetterOrDigit accepts letters and digits of any script, Cyrillic included.
        ' Only the plain space is allowed; tabs and non-breaking spaces are not. Each Char is
        ' checked alone, so both halves of a surrogate pair count as special.
        Return Char.IsLetterOrDigit(value) OrElse value = " "c
    End Function

    ''' <summary>
    ''' Определяет, содержит ли значение недопустимые символы.
    ''' </summary>
    Public Shared Function ContainsSpecialCharacters(value As String) As Boolean
        ' Nothing and an empty string count as having no special characters.
        If String.IsNullOrEmpty(value) Then Return False

        Return value.Any(Function(character) Not IsAllowedCharacter(character))
    End Function

    ''' <summary>
    ''' Возвращает уникальные спецсимволы из значения атрибута.
    ''' </summary>
    Public Shared Function GetSpecialCharacters(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty

        Dim result As New StringBuilder()

        For Each character In value
            ' Each special character is kept once, in order of first appearance. For example,
            ' "a#b#%" gives "#%".
            If Not IsAllowedCharacter(character) AndAlso result.ToString().IndexOf(character) < 0 Then
                result.Append(character)
            End If
        Next

        Return result.ToString()
    End Function

End Class
