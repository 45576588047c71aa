''' <summary>
''' Решение UI-команды создания вместимого раздела с общим архивом.
''' </summary>
Public NotInheritable Class VirtualSectionCreateCommandState
    ''' <summary>
    ''' Команду нужно показать в UI.
    ''' </summary>
    Public Property IsVisible As Boolean

    ''' <summary>
    ''' Команда доступна к выполнению.
    ''' </summary>
    Public Property IsEnabled As Boolean
End Class
