''' <summary>
''' Decides whether a project operation can run by checking, in order, read access, then write
''' access if the operation needs it, then what the saved state requires. It returns one of three
''' availability values. CanInvoke reduces that value to a boolean.
''' </summary>
Public NotInheritable Class SaveBeforeOperationPolicy
    Private Sub New()
    End Sub

    Public Shared Function Evaluate(projectContext As ProjectContext,
                                    projectSaved As Boolean,
                                    requiresWriteAccess As Boolean) As SavedProjectOperationAvailability
        ' A null context or an unreadable project blocks the operation before the saved flag is
        ' considered.
        If projectContext Is Nothing OrElse Not projectContext.CanReadProject Then
            Return SavedProjectOperationAvailability.Unavailable
        End If

        If requiresWriteAccess AndAlso Not projectContext.CanWriteProject Then
            Return SavedProjectOperationAvailability.Unavailable
        End If

        If projectSaved Then
            ' A saved project also needs both the folder and the database usable. For example, a
            ' usable folder with an unusable database gives Unavailable.
            If projectContext.CanUseProjectFolder AndAlso projectContext.CanUseProjectDatabase Then
                Return SavedProjectOperationAvailability.Available
            End If

            Return SavedProjectOperationAvailability.Unavailable
        End If

        ' An unsaved project is offered a save first only when it is writable, even if the
        ' operation itself needs only read access.
        If projectContext.CanWriteProject Then
            Return SavedProjectOperationAvailability.SaveRequired
        End If

        Return SavedProjectOperationAvailability.Unavailable
    End Function

    Public Shared Function CanInvoke(projectContext As ProjectContext,
                                     projectSaved As Boolean,
                                     requiresWriteAccess As Boolean) As Boolean
        ' SaveRequired counts as invokable here, so true does not mean the operation can run
        ' without saving first.
        Return Evaluate(projectContext, projectSaved, requiresWriteAccess) <>
               SavedProjectOperationAvailability.Unavailable
    End Function

End Class
