''' <summary>
''' Решает, нужно ли спрашивать пользователя о проекте, если он закрывается без сохранения.
''' </summary>
Public NotInheritable Class UnsavedProjectClosePolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Any single false condition suppresses the prompt: the project is closed, already saved,
    ''' read-only, or had a refresh error.
    ''' </summary>
    Public Shared Function ShouldPromptForSave(projectIsOpen As Boolean, projectIsSaved As Boolean, projectIsReadOnly As Boolean, hasRefreshError As Boolean) As Boolean
        ' Если ошибка refresh уже была показана, просьба сохраниться будет только добавлять шум.
        Return projectIsOpen AndAlso Not projectIsSaved AndAlso Not projectIsReadOnly AndAlso Not hasRefreshError
    End Function
End Class
