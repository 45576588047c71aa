''' <summary>
''' Shows the interactive save report only when it has content, always when there are errors, and
''' otherwise as showSuccessfulReport says.
''' </summary>
Public NotInheritable Class ProjectSaveReportPolicy
    Private Sub New()
    End Sub

    Public Shared Function ShouldShowInteractiveReport(hasContent As Boolean, hasErrors As Boolean, showSuccessfulReport As Boolean) As Boolean
        If Not hasContent Then
            Return False
        End If

        If hasErrors Then
            Return True
        End If

        Return showSuccessfulReport
    End Function
End Class
