Imports System.IO

Namespace Ectd
    ''' <summary>
    ''' Folder layout of the per-sequence draft documents (ECTD/AUTHORING/DRAFTS/&lt;sequenceId&gt;/documents)
    ''' and of the working copies of imported documents, plus the file check the integrity
    ''' verification runs on them.
    ''' </summary>
    Friend NotInheritable Class EctdWorkspaceStorage
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The folder attached documents of the sequence are copied into.
        ''' </summary>
        Public Shared Function DraftFolder(projectFolder As String, sequence As EctdAuthoringSequence) As String
            If sequence Is Nothing Then Throw New ArgumentNullException(NameOf(sequence))
            Return DraftBoundary(projectFolder, sequence.SequenceId, String.Empty, sequence)
        End Function

        ''' <summary>
        ''' The folder a document of the sequence must lie strictly inside. It depends only on the
        ''' sequence ID, so a relative path read back from the database is held to the same
        ''' boundary it was written into. When the sequence is given, its ID must be that ID.
        ''' </summary>
        Public Shared Function DraftBoundary(projectFolder As String, sequenceId As String, relativePath As String, sequence As EctdAuthoringSequence) As String
            Dim id = (If(sequenceId, String.Empty)).Trim()
            Dim parsed As Guid
            ' Only the 32-hex form is a folder name, so no separator or ".." can reach the path.
            If Not Guid.TryParseExact(id, "N", parsed) OrElse
               (sequence IsNot Nothing AndAlso Not String.Equals(sequence.SequenceId, id, StringComparison.OrdinalIgnoreCase)) Then
                Throw New EctdAuthoringException("SEQUENCE_ID_INVALID", "A valid sequence ID is required for the draft workspace.", sequenceId, Nothing, Nothing)
            End If
            Dim root = Path.TrimEndingDirectorySeparator(Path.GetFullPath(projectFolder))
            Dim parts = EctdLifecycleAuthoringService.AuthoringRelativePath.Split("/"c).ToList()
            parts.Insert(0, root)
            parts.Add(EctdLifecycleAuthoringService.DraftsFolderName)
            parts.Add(id.ToLowerInvariant())
            parts.Add(EctdLifecycleAuthoringService.DocumentsFolderName)
            Return Path.Combine(parts.ToArray())
        End Function

        ''' <summary>
        ''' The working copy of an imported leaf document, resolved under the project folder.
        ''' A path that escapes the project or passes a reparse point is an IOException, so the
        ''' integrity check records it against the leaf.
        ''' </summary>
        Public Shared Function ResolveImportedDocument(snapshot As EctdProjectSnapshot, leaf As EctdStoredLeaf) As String
            If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))
            If leaf Is Nothing Then Throw New ArgumentNullException(NameOf(leaf))
            Dim root = Path.TrimEndingDirectorySeparator(Path.GetFullPath(snapshot.ProjectFolder))
            Dim relative As String
            Try
                relative = EctdSequencePackageService.NormalizeSafeRelativePath(leaf.WorkspaceRelativePath, "WORKSPACE_PATH_INVALID")
            Catch ex As EctdSequencePackageException
                Throw New IOException("The working document path is not a safe project-relative path.", ex)
            End Try
            Dim fullPath = Path.GetFullPath(Path.Combine(root, relative.Replace("/"c, Path.DirectorySeparatorChar)))
            If Not EctdSequencePackageService.IsStrictlyInside(root, fullPath) Then
                Throw New IOException("The working document is outside the project folder.")
            End If
            Try
                EctdSequencePackageService.EnsureNoReparsePoints(root, fullPath)
            Catch ex As EctdSequencePackageException
                Throw New IOException("The working document path contains a reparse point.", ex)
            End Try
            Return fullPath
        End Function

        ''' <summary>
        ''' Throws an IOException when the file is missing or its length differs, and, when
        ''' verifySha256 is set, when its SHA-256 differs (compared ignoring case).
        ''' </summary>
        Public Shared Sub VerifyFile(pathValue As String, expectedSha256 As String, expectedLength As Long, verifySha256 As Boolean)
            If Not File.Exists(pathValue) Then
                Throw New FileNotFoundException("The working document was not found.", pathValue)
            End If
            If New FileInfo(pathValue).Length <> expectedLength Then
                Throw New IOException("The working document length does not match its source receipt.")
            End If
            If verifySha256 AndAlso
               Not String.Equals(EctdSequencePackageService.ComputeSha256(pathValue, Nothing), expectedSha256, StringComparison.OrdinalIgnoreCase) Then
                Throw New IOException("The working document SHA-256 does not match its source receipt.")
            End If
        End Sub
    End Class
End Namespace
