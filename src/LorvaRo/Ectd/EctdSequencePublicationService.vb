' Publishes a Frozen eCTD authoring sequence by building it twice, once as a folder and once as a
' ZIP, in a chosen directory, and then moving the sequence to Published. Publish checks the
' request and reads the project snapshot to confirm the sequence exists, still has the expected
' revision and is Frozen. It then calls the injected package service once per output mode. The two
' artifact receipts must agree before the lifecycle transition runs, and the ZIP receipt is passed
' to that transition. Progress reports and cancellation checks all go through one operation
' context shared by every step.
Imports System.IO

Namespace Ectd
    Public NotInheritable Class EctdSequencePublicationRequest

        Public Property ProjectFolder As String = String.Empty
        Public Property SequenceId As String = String.Empty
        ''' <summary>
        ''' Concurrency token: it must be zero or greater and equal the sequence's current Revision,
        ''' and the same value is passed on to the transition.
        ''' </summary>
        Public Property ExpectedSequenceRevision As Long
        ''' <summary>
        ''' The directory must already exist, because Publish does not create it; relative paths are
        ''' resolved against the process's current directory.
        ''' </summary>
        Public Property DestinationDirectory As String = String.Empty

    End Class

    Public NotInheritable Class EctdSequencePublicationResult

        Friend Sub New(sequence As EctdAuthoringSequence,
                       folderPackage As EctdBoundSequencePackageResult,
                       zipPackage As EctdBoundSequencePackageResult)
            Me.Sequence = sequence
            Me.FolderPackage = folderPackage
            Me.ZipPackage = zipPackage
        End Sub

        Public ReadOnly Property Sequence As EctdAuthoringSequence
        Public ReadOnly Property FolderPackage As EctdBoundSequencePackageResult
        Public ReadOnly Property ZipPackage As EctdBoundSequencePackageResult
        ''' <summary>
        ''' FolderPath and ZipPath read the destination paths reported by each package result, not
        ''' the paths Publish computed.
        ''' </summary>
        Public ReadOnly Property FolderPath As String
            Get
                Return FolderPackage.PackageResult.DestinationPath
            End Get
        End Property

        Public ReadOnly Property ZipPath As String
            Get
                Return ZipPackage.PackageResult.DestinationPath
            End Get
        End Property

    End Class

    Public NotInheritable Class EctdSequencePublicationService

        ''' <summary>
        ''' A sequence number of 0003 yields a folder named ectd-sequence-0003 and a file named
        ''' ectd-sequence-0003.zip, both directly under the destination root.
        ''' </summary>
        Public Const OutputNamePrefix As String = "ectd-sequence-"
        Private ReadOnly _packageService As EctdBoundSequencePackageService

        Public Sub New(packageService As EctdBoundSequencePackageService)
            If packageService Is Nothing Then Throw New ArgumentNullException(NameOf(packageService))
            _packageService = packageService
        End Sub

        Public Function Publish(request As EctdSequencePublicationRequest,
                                Optional operationContext As DossierOperationContext = Nothing) As EctdSequencePublicationResult
            If request Is Nothing Then Throw PublicationError("REQUEST_REQUIRED", "A sequence publication request is required.")
            If request.ExpectedSequenceRevision < 0 Then Throw PublicationError("SEQUENCE_REVISION_INVALID", "The expected sequence revision is invalid.")

            ' A caller-supplied context is used as is; otherwise one is created for the publish
            ' kind so that the progress and cancellation calls below still have a target.
            Dim publicationContext = If(operationContext, DossierOperationContext.Create(DossierOperationKind.EctdSequencePublish, Nothing))
            publicationContext.ThrowIfCancellationRequested()
            Dim destinationRoot As String
            Try
                ' Only path-format errors are turned into DESTINATION_DIRECTORY_INVALID by the
                ' filter below; any other exception propagates unchanged.
                destinationRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(request.DestinationDirectory))
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse
                                       TypeOf ex Is NotSupportedException OrElse
                                       TypeOf ex Is PathTooLongException
                Throw PublicationError("DESTINATION_DIRECTORY_INVALID", "The sequence publication destination directory is invalid.", ex)
            End Try

            If Not Directory.Exists(destinationRoot) Then Throw PublicationError("DESTINATION_DIRECTORY_MISSING", "The sequence publication destination directory was not found.")
            Dim snapshot = EctdLifecycleAuthoringService.ReadSnapshot(request.ProjectFolder, publicationContext)
            ' Matching is ordinal and case-sensitive, and if several entries share an id, the
            ' first one wins.
            Dim sequence = snapshot.Sequences.FirstOrDefault(Function(item) String.Equals(item.SequenceId, request.SequenceId, StringComparison.Ordinal))
            If sequence Is Nothing Then Throw PublicationError("SEQUENCE_NOT_FOUND", "The selected sequence was not found.")
            ' A differing revision means the sequence was edited after the caller read it, so
            ' nothing is built.
            If sequence.Revision <> request.ExpectedSequenceRevision Then
                Throw PublicationError("SEQUENCE_REVISION_CONFLICT", "The selected sequence changed before publication.")
            End If

            If sequence.Status <> EctdAuthoringSequenceStatus.Frozen Then
                Throw PublicationError("SEQUENCE_NOT_FROZEN", "Only a Frozen sequence can be published.")
            End If

            Dim outputName = OutputNamePrefix & sequence.SequenceNumber
            Dim folderPath = Path.Combine(destinationRoot, outputName)
            Dim zipPath = Path.Combine(destinationRoot, outputName & ".zip")
            publicationContext.Report("ectd-sequence-publication.folder", 0, 0, "")
            Dim folderPackage = _packageService.Build(CreatePackageRequest(request, folderPath, EctdSequencePackageOutputMode.Folder), publicationContext)
            ' Checking cancellation between the builds means a cancel that arrives after the
            ' folder build skips the ZIP build and the transition.
            publicationContext.ThrowIfCancellationRequested()
            publicationContext.Report("ectd-sequence-publication.zip", 0, 0, "")
            Dim zipPackage = _packageService.Build(CreatePackageRequest(request, zipPath, EctdSequencePackageOutputMode.Zip), publicationContext)
            ' Comparing the receipts before the transition ensures the sequence is only marked
            ' Published when both outputs describe the same verified artifact.
            EnsureSameReceipt(folderPackage.PackageResult.ArtifactReceipt, zipPackage.PackageResult.ArtifactReceipt)
            publicationContext.ThrowIfCancellationRequested()
            publicationContext.Report("ectd-sequence-publication.transition", 0, 0, "")
            Dim publishedSequence = EctdLifecycleAuthoringService.TransitionSequence(
                request.ProjectFolder,
                request.SequenceId,
                request.ExpectedSequenceRevision,
                EctdAuthoringSequenceStatus.Published,
                zipPackage.PackageResult.ArtifactReceipt,
                publicationContext)
            publicationContext.Report("ectd-sequence-publication.complete", 0, 0, "")

            Return New EctdSequencePublicationResult(publishedSequence, folderPackage, zipPackage)
        End Function

        ''' <summary>
        ''' The package request does not carry the expected revision, so each build locates the
        ''' sequence by project folder and SequenceId alone.
        ''' </summary>
        Private Shared Function CreatePackageRequest(request As EctdSequencePublicationRequest,
                                                     destinationPath As String,
                                                     outputMode As EctdSequencePackageOutputMode) As EctdBoundSequencePackageRequest
            Return New EctdBoundSequencePackageRequest() With {
                .ProjectFolder = request.ProjectFolder,
                .SequenceId = request.SequenceId,
                .DestinationPath = destinationPath,
                .OutputMode = outputMode
            }
        End Function

        ''' <summary>
        ''' A missing receipt on either side counts as a mismatch. Size must match exactly, while
        ''' the hash and relative path are compared case-insensitively.
        ''' </summary>
        Private Shared Sub EnsureSameReceipt(left As EctdArtifactReceipt,
                                             right As EctdArtifactReceipt)
            If left Is Nothing OrElse right Is Nothing OrElse
               left.Size <> right.Size OrElse
               Not String.Equals(left.Sha256, right.Sha256, StringComparison.OrdinalIgnoreCase) OrElse
               Not String.Equals(left.ProjectRelativePath, right.ProjectRelativePath, StringComparison.OrdinalIgnoreCase) Then
                Throw PublicationError("PACKAGE_RECEIPT_MISMATCH", "The folder and ZIP outputs do not share the same verified canonical receipt.")
            End If
        End Sub

        ''' <summary>
        ''' Every error raised in this class uses this helper, which passes the code and message
        ''' along with Nothing as the third constructor argument.
        ''' </summary>
        Private Shared Function PublicationError(code As String,
                                                 message As String,
                                                 Optional innerException As Exception = Nothing) As EctdSequencePackageException
            Return New EctdSequencePackageException(code, message, Nothing, innerException)
        End Function

    End Class

End Namespace
