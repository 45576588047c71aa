''' <summary>
''' Interprets the protection level stored as text in an attribute.
''' </summary>
Public NotInheritable Class AttributeProtectionPolicy

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Определяет, относится ли уровень охраны к повышенному.
    ''' </summary>
    ''' <param name="value">Строковое представление уровня охраны.</param>
    ''' <returns><c>True</c>, если уровень охраны не ниже второго.</returns>
    Public Shared Function IsProtectionIIOrHigher(value As String) As Boolean
        Dim level As Integer

        ' Text that is not an integer gives False. That includes Nothing, an empty string and
        ' "II". " 3" gives True, because TryParse allows surrounding whitespace.
        Return Integer.TryParse(value, level) AndAlso level >= 2
    End Function

End Class
