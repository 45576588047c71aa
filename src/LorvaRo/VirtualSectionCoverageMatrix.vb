''' <summary>
''' Матричное представление структуры источников: строки - относительные пути,
''' колонки - выбранные подразделы-вместилища. Модель не хранит expand/selection состояние UI.
''' </summary>
Public NotInheritable Class VirtualSectionCoverageMatrix
    ''' <summary>
    ''' Both lists are created once. Callers fill them in place and cannot replace them.
    ''' </summary>
    Public ReadOnly Property Columns As New List(Of VirtualSectionCandidate)
    Public ReadOnly Property Rows As New List(Of VirtualSectionMatrixRow)
End Class
