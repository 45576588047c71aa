''' <summary>
''' Состояние одного пересечения "относительный путь" x "подраздел-вместилище".
''' </summary>
Public NotInheritable Class VirtualSectionMatrixCell
    ''' <summary>
    ''' All values default to False or zero, as in the cells GetCell returns for ids without an
    ''' entry.
    ''' </summary>
    Public Property SectionExists As Boolean
    Public Property FolderCount As Integer
    Public Property FileCount As Integer
End Class
