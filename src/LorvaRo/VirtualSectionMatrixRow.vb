''' <summary>
''' Одна строка матрицы покрытия: вложенный путь под кандидатом и состояния по колонкам.
''' </summary>
Public NotInheritable Class VirtualSectionMatrixRow
    Public Property MatrixKey As String = ""
    Public Property RelativePath As String = ""
    Public Property DisplayPath As String = ""

    ''' <summary>
    ''' Строку можно сопоставить с разделом.
    ''' </summary>
    Public Property IsMappable As Boolean
    ''' <summary>
    ''' Keys are candidate node ids, compared ignoring case.
    ''' </summary>
    Public ReadOnly Property Cells As New Dictionary(Of String, VirtualSectionMatrixCell)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' A null id or a missing id returns a new empty cell with no section and zero counts. That
    ''' cell is not stored in Cells, so changes made to it are lost.
    ''' </summary>
    Public Function GetCell(nodeId As String) As VirtualSectionMatrixCell
        Dim cell As VirtualSectionMatrixCell = Nothing
        If Cells.TryGetValue(If(nodeId, ""), cell) Then
            Return cell
        End If

        Return New VirtualSectionMatrixCell()
    End Function

    Public ReadOnly Property TotalFileCount As Integer
        Get
            ' This sums FileCount over every stored cell, across all columns of the row.
            Return Cells.Values.Sum(Function(cell) cell.FileCount)
        End Get
    End Property

    Public ReadOnly Property BranchesWithFiles As Integer
        Get
            ' This counts the columns that hold at least one file, not the number of files.
            Return Cells.Values.Where(Function(cell) cell.FileCount > 0).Count()
        End Get
    End Property
End Class
