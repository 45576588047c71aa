''' <summary>
''' Результат проверки, можно ли выбранные кандидаты объединить в один вместимый раздел.
''' </summary>
Public NotInheritable Class VirtualSectionCompatibilityResult
    ''' <summary>
    ''' Выбранный набор кандидатов совместим по контракту атрибутов.
    ''' </summary>
    Public Property IsCompatible As Boolean
    ''' <summary>
    ''' Пояснение, если виртуальный раздел создать нельзя.
    ''' </summary>
    Public Property Message As String = ""
    ''' <summary>
    ''' Выбраны кандидаты с разным набором требуемых атрибутов.
    ''' </summary>
    Public Property HasDifferentAttributes As Boolean
    ''' <summary>
    ''' Выбраны кандидаты из разных родительских веток.
    ''' </summary>
    Public Property HasDifferentParents As Boolean
End Class
