' Copies a protected sequence's XML file into a per-sequence folder under the project folder, then
' copies its HTML and signature companion files, and reports each outcome in a result object. The
' archive policy first resolves the target path and decides whether an existing archived copy can
' be reused, in which case nothing is written. Every file-system call goes through the injected
' path-preparing function. When a compensation journal is given, it is told about each directory
' and file before that item is created. Checkpoint callbacks run between the steps.
Imports System.Globalization
Imports System.IO

Friend NotInheritable Class ProjectProtectedSequenceSavePipeline
    Implements IProjectProtectedSequenceSavePipeline

    ''' <summary>
    ''' Applied to every path just before it reaches Directory or File; the paths written to
    ''' diagnostics and stored in the result stay unprepared.
    ''' </summary>
    Private ReadOnly prepareFileSystemPath As Func(Of String, String)

    Public Sub New(prepareFileSystemPath As Func(Of String, String))
        If prepareFileSystemPath Is Nothing Then Throw New ArgumentNullException(NameOf(prepareFileSystemPath))
        Me.prepareFileSystemPath = prepareFileSystemPath
    End Sub

    Public Function Execute(request As ProjectProtectedSequenceSaveRequest,
                            callbacks As ProjectProtectedSequenceSaveCallbacks,
                            Optional diagnosticScope As DossierDiagnosticScope = Nothing,
                            Optional compensationJournal As ProjectSaveCompensationJournal = Nothing) As ProjectProtectedSequenceSaveResult Implements IProjectProtectedSequenceSavePipeline.Execute
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        ' Null callbacks become an empty set, so the code below only needs to check each
        ' individual delegate.
        If callbacks Is Nothing Then callbacks = New ProjectProtectedSequenceSaveCallbacks()

        ' The sequence number is formatted with the invariant culture, so the folder name does not
        ' depend on the current locale.
        Dim result As New ProjectProtectedSequenceSaveResult() With {
            .SequenceFolderName = DossierSequenceNumberPolicy.FormatProjectFolderName(request.SequenceNumber.ToString(CultureInfo.InvariantCulture), 0),
            .SequenceFolderPath = Path.Combine(request.ProjectFolder, .SequenceFolderName)
        }

        Dim archiveResolution As ProjectProtectedSequenceArchiveResolution = ProjectProtectedSequenceArchivePolicy.Inspect(request, callbacks.GetRegisteredXml?.Invoke(), prepareFileSystemPath)
        result.TargetXmlPath = archiveResolution.TargetPath
        ' This is set before the reuse check, so it is true on both the reuse path and the copy
        ' path.
        result.SourceXmlProcessed = True

        ' On reuse the method returns before any folder creation, copy, registration or history
        ' step, so the copy flags and HistoryMessage keep their defaults.
        If archiveResolution.Reused Then
            result.XmlReused = True
            RaiseDiagnosticStep(diagnosticScope, "protected_xml_reused", "Path=" & result.TargetXmlPath)
            Return result
        End If

        RaiseDiagnosticStep(diagnosticScope, "protected_xml_sequence_folder.before", "Folder=" & result.SequenceFolderPath)
        ' The journal records the directory before CreateDirectory runs; CreateDirectory does
        ' nothing if the folder already exists.
        compensationJournal?.ProtectDirectoryCreation(PreparePath(result.SequenceFolderPath))
        Directory.CreateDirectory(PreparePath(result.SequenceFolderPath))
        InvokeCallback(callbacks.Checkpoint)

        RaiseDiagnosticStep(diagnosticScope, "protected_xml_exists.before", "Path=" & request.SourceXmlPath)
        InvokeCallback(callbacks.SetSaveProgress)
        InvokeCallback(callbacks.Checkpoint)

        Dim XMLFileName As String = Path.GetFileName(request.SourceXmlPath)
        ' An existing target is kept, not overwritten, and XmlCopied stays False; in either case
        ' the identity check below runs on whatever file is at the target.
        If Not File.Exists(PreparePath(result.TargetXmlPath)) Then
            RaiseDiagnosticStep(diagnosticScope, "protected_xml_copy.before", "Source=" & request.SourceXmlPath & "; Target=" & result.TargetXmlPath)
            compensationJournal?.ProtectFile(PreparePath(result.TargetXmlPath))
            File.Copy(PreparePath(request.SourceXmlPath), PreparePath(result.TargetXmlPath), False)
            result.XmlCopied = True
        End If
        ProjectProtectedSequenceArchivePolicy.VerifyIdentity(PreparePath(result.TargetXmlPath), archiveResolution, request.SourceXmlPath)
        InvokeCallback(callbacks.Checkpoint)

        RaiseDiagnosticStep(diagnosticScope, "protected_xml_addfiles.before", String.Empty)
        If callbacks.RegisterXml IsNot Nothing Then
            ' The rollback is registered only when both a rollback callback and a journal exist,
            ' and it is registered before RegisterXml runs; the path and number are captured in
            ' locals for the lambda.
            If callbacks.RollbackXmlRegistration IsNot Nothing AndAlso compensationJournal IsNot Nothing Then
                Dim targetPath As String = PreparePath(result.TargetXmlPath)
                Dim sequenceNumber As Integer = request.SequenceNumber
                compensationJournal.RegisterRollback("Protected sequence XML registration", Sub() callbacks.RollbackXmlRegistration.Invoke(targetPath, sequenceNumber))
            End If
            callbacks.RegisterXml.Invoke(PreparePath(result.TargetXmlPath), request.SequenceNumber)
        End If
        InvokeCallback(callbacks.Checkpoint)

        RaiseDiagnosticStep(diagnosticScope, "protected_xml_history.before", String.Empty)
        result.HistoryMessage = "XML File with sequence " & result.SequenceFolderName & " stored in " & result.TargetXmlPath
        result.HistoryEventCode = "SeqXMLMoved"
        InvokeCallback(callbacks.Checkpoint)

        Dim sourceDirectory As String = Path.GetDirectoryName(request.SourceXmlPath)
        ' For a source "C:\in\seq.xml", the companions looked up beside it are "seq.html" and
        ' "seq.xml.sig", and each is copied into the sequence folder.
        Dim htmlFileName As String = Path.GetFileNameWithoutExtension(XMLFileName) & ".html"
        result.HtmlCopied = CopyCompanionIfMissing(Path.Combine(sourceDirectory, htmlFileName), Path.Combine(result.SequenceFolderPath, htmlFileName), "protected_html_copy.before", callbacks, diagnosticScope, compensationJournal)

        Dim signatureFileName As String = XMLFileName & ".sig"
        result.SignatureCopied = CopyCompanionIfMissing(Path.Combine(sourceDirectory, signatureFileName), Path.Combine(result.SequenceFolderPath, signatureFileName), "protected_sig_copy.before", callbacks, diagnosticScope, compensationJournal)
        InvokeCallback(callbacks.Checkpoint)

        Return result
    End Function

    ''' <summary>
    ''' Returns True only when the source exists and the target does not; otherwise nothing is
    ''' copied. Checkpoint runs before each check and before the copy.
    ''' </summary>
    Private Function CopyCompanionIfMissing(sourcePath As String,
                                            targetPath As String,
                                            diagnosticPhase As String,
                                            callbacks As ProjectProtectedSequenceSaveCallbacks,
                                            diagnosticScope As DossierDiagnosticScope,
                                            compensationJournal As ProjectSaveCompensationJournal) As Boolean
        InvokeCallback(callbacks.Checkpoint)
        If Not File.Exists(PreparePath(sourcePath)) Then Return False

        InvokeCallback(callbacks.Checkpoint)
        If File.Exists(PreparePath(targetPath)) Then Return False

        InvokeCallback(callbacks.Checkpoint)
        RaiseDiagnosticStep(diagnosticScope, diagnosticPhase, "Source=" & sourcePath & "; Target=" & targetPath)
        compensationJournal?.ProtectFile(PreparePath(targetPath))
        ' Overwrite is True here, so a target that appears between the existence check and the
        ' copy is replaced.
        File.Copy(PreparePath(sourcePath), PreparePath(targetPath), True)
        Return True
    End Function

    Private Function PreparePath(pathValue As String) As String
        Return prepareFileSystemPath.Invoke(pathValue)
    End Function

    ''' <summary>
    ''' A missing callback is skipped without error.
    ''' </summary>
    Private Shared Sub InvokeCallback(callback As Action)
        If callback IsNot Nothing Then callback.Invoke()
    End Sub

    Private Shared Sub RaiseDiagnosticStep(diagnosticScope As DossierDiagnosticScope,
                                           phase As String,
                                           details As String)
        If diagnosticScope IsNot Nothing Then diagnosticScope.Step(phase, details)
    End Sub

End Class
