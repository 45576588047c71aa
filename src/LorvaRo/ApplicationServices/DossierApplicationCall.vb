Namespace ApplicationServices

    ''' <summary>
    ''' Represents the result of a high-level application facade call.
    ''' </summary>
    ''' <typeparam name="TResult">Automation result type.</typeparam>
    Public NotInheritable Class DossierApplicationCall(Of TResult)

        ''' <summary>Gets the automation result produced by the underlying service.</summary>
        Public ReadOnly Property Result As TResult

        ''' <summary>Gets the classified application outcome for this call.</summary>
        Public ReadOnly Property Outcome As DossierApplicationOutcome

        ''' <summary>
        ''' Both values are stored unchanged. The outcome is computed by the code that builds this
        ''' object, and only that code keeps Result and Outcome consistent with each other.
        ''' </summary>
        Public Sub New(result As TResult, outcome As DossierApplicationOutcome)
            Me.Result = result
            Me.Outcome = outcome
        End Sub

    End Class

End Namespace
