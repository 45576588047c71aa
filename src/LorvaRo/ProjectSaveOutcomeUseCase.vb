''' <summary>
''' Presents how a save ended and gives the window back to the user. In automation mode the
''' result goes to FinalizeAutomation instead of dialogs.
''' </summary>
Friend NotInheritable Class ProjectSaveOutcomeUseCase

    ''' <summary>
    ''' Every callback is optional and is skipped when Nothing. Success clears progress, reports,
    ''' records the project folder, resets the reminder flag and restores expansion directly,
    ''' without RestoreView, then releases the window.
    ''' </summary>
    Public Sub PresentSuccess(request As ProjectSaveSuccessPresentationRequest,
                              callbacks As ProjectSaveOutcomeCallbacks)
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        If callbacks Is Nothing Then Throw New ArgumentNullException(NameOf(callbacks))

        callbacks.ClearProgress?.Invoke()
        ' Automation gets no report dialog: the report text goes to FinalizeAutomation, which is
        ' passed True.
        If request.AutomationMode Then
            callbacks.FinalizeAutomation?.Invoke(True, request.CompletionMessage, request.ReportText)
        ElseIf ProjectSaveReportPolicy.ShouldShowInteractiveReport(request.ReportText.Length > 0, request.ReportHasErrors, request.ShowSuccessfulReport) Then
            ' Only the report policy, which is given ShowSuccessfulReport, decides whether a
            ' report appears after a successful save.
            callbacks.ShowReport?.Invoke(request.ReportText, request.ReportHasErrors)
        End If
        ' An empty target folder adds no recent-project entry.
        If request.TargetProjectFolder.Length > 0 Then callbacks.AddRecentProject?.Invoke(request.TargetProjectFolder)
        callbacks.SetSaveReminderShown?.Invoke(False)
        callbacks.RestoreExpansion?.Invoke()
        ' Release runs last, so the window is re-enabled only after the outcome has been
        ' presented.
        Release(callbacks)
    End Sub

    ''' <summary>
    ''' The original view is restored when possible, the modified tree view otherwise. The
    ''' report is shown interactively only when it has content and errors.
    ''' </summary>
    Public Sub PresentFailure(request As ProjectSaveFailurePresentationRequest,
                              callbacks As ProjectSaveOutcomeCallbacks)
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        If callbacks Is Nothing Then Throw New ArgumentNullException(NameOf(callbacks))

        callbacks.ClearProgress?.Invoke()
        ' The view is restored before any error or dialog, so the user sees it behind them.
        RestoreView(callbacks)
        If request.AutomationMode Then
            ' Automation records the failure message twice: as an error entry and as the message
            ' FinalizeAutomation receives with False.
            callbacks.AddAutomationError?.Invoke(request.Failure.Message)
            callbacks.FinalizeAutomation?.Invoke(False, request.Failure.Message, request.ReportText)
        Else
            ' False is passed in place of ShowSuccessfulReport, so that setting never affects a
            ' failure.
            If ProjectSaveReportPolicy.ShouldShowInteractiveReport(request.ReportText.Length > 0, request.ReportHasErrors, False) Then
                callbacks.ShowReport?.Invoke(request.ReportText, request.ReportHasErrors)
            End If
            ' In interactive mode ShowFailure always runs, after any report.
            callbacks.ShowFailure?.Invoke(request.Failure, request.ReportText)
        End If
        Release(callbacks)
    End Sub

    ''' <summary>
    ''' A save stopped before it wrote anything (cancelled or refused by a check).
    ''' </summary>
    Public Sub PresentInterruption(request As ProjectSaveInterruptionRequest,
                                   callbacks As ProjectSaveOutcomeCallbacks)
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        If callbacks Is Nothing Then Throw New ArgumentNullException(NameOf(callbacks))

        callbacks.ClearProgress?.Invoke()
        RestoreView(callbacks)
        If request.AutomationMode Then
            ' An empty message adds no automation error. FinalizeAutomation is called only when
            ' FinalizeAutomationResult is set.
            If request.Message.Length > 0 Then callbacks.AddAutomationError?.Invoke(request.Message)
            If request.FinalizeAutomationResult Then callbacks.FinalizeAutomation?.Invoke(False, request.Message, request.ReportText)
        ElseIf ProjectSaveReportPolicy.ShouldShowInteractiveReport(request.ReportText.Length > 0, request.ReportIsErrorState, False) Then
            callbacks.ShowReport?.Invoke(request.ReportText, request.ReportIsErrorState)
        End If
        Release(callbacks)
    End Sub

    Private Shared Sub RestoreView(callbacks As ProjectSaveOutcomeCallbacks)
        ' A missing RestoreOriginalView callback counts as not restored, so the modified tree view
        ' is shown instead. Expansion is restored only over the original view.
        Dim restored = callbacks.RestoreOriginalView IsNot Nothing AndAlso callbacks.RestoreOriginalView.Invoke()
        If restored Then
            callbacks.RestoreExpansion?.Invoke()
        Else
            callbacks.RestoreModifiedTreeView?.Invoke()
        End If
    End Sub

    ''' <summary>
    ''' Each Present method ends here: the tree and form are enabled, closing is allowed again, and
    ''' then Checkpoint runs.
    ''' </summary>
    Private Shared Sub Release(callbacks As ProjectSaveOutcomeCallbacks)
        callbacks.SetTreeEnabled?.Invoke(True)
        callbacks.SetFormEnabled?.Invoke(True)
        callbacks.SetPreventClose?.Invoke(False)
        callbacks.Checkpoint?.Invoke()
    End Sub

End Class
