''' <summary>
''' Предварительный итог подготовки вместимого раздела с общим архивом.
''' </summary>
Public NotInheritable Class VirtualSectionPreview
    ''' <summary>
    ''' Сколько файлов относится к целевому абстрактному подразделу-вместилищу.
    ''' </summary>
    Public Property TargetOwnFileCount As Integer

    ''' <summary>
    ''' Сколько файлов будет вынесено в общий архив.
    ''' </summary>
    Public Property ImportedFileCount As Integer

    ''' <summary>
    ''' Сколько файлов не удалось однозначно соотнести ни с одним каталогом-источником.
    ''' </summary>
    Public Property UnmatchedFileCount As Integer

    ''' <summary>
    ''' Суммарное число источников, которые войдут в состав нового вместимого раздела.
    ''' </summary>
    Public Property SourceCount As Integer
End Class
