Namespace Automation

''' <summary>
''' Хранит состояние выполнения сценария автоматической обработки.
''' </summary>
Public NotInheritable Class AutomationExecutionContext

    ''' <summary>
    ''' Both flags are Shared, so every thread and caller in the process sees the same values.
    ''' Nothing here resets them; they stay set until a caller clears them.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' True пока выполняется сценарий обработки досье без участия пользователя.
    ''' </summary>
    Public Shared Property IsHeadless As Boolean

    ''' <summary>
    ''' True пока выполняется сценарий, который нельзя продолжать после
    ''' пользовательской ошибки.
    ''' </summary>
    Public Shared Property ThrowOnFriendlyError As Boolean

End Class

End Namespace
