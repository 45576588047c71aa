''' <summary>
''' Evaluates whether Actual data cut write access is currently allowed.
''' </summary>
Public NotInheritable Class DossierActualDataCutAccessPolicy

    ''' <summary>
    ''' Prevents instantiation of the policy utility.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Evaluates whether the current Actual data cut write attempt is allowed.
    ''' </summary>
    ''' <param name="canWriteProject">True when the current context permits project writes.</param>
    ''' <param name="administratorModeEnabled">True when Administrator mode has already been enabled.</param>
    ''' <returns>The access decision for the requested write attempt.</returns>
    Public Shared Function Evaluate(canWriteProject As Boolean,
                                     administratorModeEnabled As Boolean) As DossierActualDataCutAccessDecision
        ' This is checked first, so administrator mode never overrides a context that cannot write
        ' the project.
        If Not canWriteProject Then
            Return DossierActualDataCutAccessDecision.ProjectNotWritable
        End If

        If administratorModeEnabled Then
            Return DossierActualDataCutAccessDecision.Allowed
        End If

        ' A writable project without administrator mode asks for authorization instead of refusing
        ' outright.
        Return DossierActualDataCutAccessDecision.AdministratorAuthorizationRequired
    End Function

End Class
