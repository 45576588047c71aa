Imports System.IO
Imports System.Threading

Namespace RegulatoryPacks
    ''' <summary>
    ''' Lists the installed packs under the storage root. Each pack lives in its own folder named by
    ''' its manifest SHA-256; a folder that fails verification is reported as an issue, never as a
    ''' pack.
    ''' </summary>
    Public NotInheritable Class RegulatoryContentPackCatalog
        Friend Const RootFolderName As String = "RegulatoryPacks"

        Private ReadOnly _verifier As RegulatoryContentPackVerifier
        Private ReadOnly _rootPath As String

        Public Sub New(verifier As RegulatoryContentPackVerifier, rootPath As String)
            If verifier Is Nothing Then Throw New ArgumentNullException(NameOf(verifier))
            _verifier = verifier
            _rootPath = ResolveRootPath(rootPath)
        End Sub

        ''' <summary>
        ''' Null or whitespace selects the machine-local application data folder; anything else is
        ''' made absolute. The result has no trailing separator.
        ''' </summary>
        Public Shared Function ResolveRootPath(rootPath As String) As String
            Dim trimmed = If(rootPath, String.Empty).Trim()
            If trimmed.Length = 0 Then
                trimmed = Path.Combine(ApplicationDataPaths.GetLocalRoot(), RootFolderName)
            End If
            Return Path.TrimEndingDirectorySeparator(Path.GetFullPath(trimmed))
        End Function

        Public Function InspectInstalled(Optional cancellationToken As CancellationToken = Nothing) As RegulatoryContentPackCatalogSnapshot
            cancellationToken.ThrowIfCancellationRequested()
            Dim snapshot As New RegulatoryContentPackCatalogSnapshot()
            ' A storage root that does not exist yet simply holds no packs.
            If Not Directory.Exists(_rootPath) Then Return snapshot
            RegulatoryContentPackFileSystemPolicy.EnsureExistingChainHasNoReparsePoints(_rootPath)

            ' Folders starting with "." are installer staging folders and are skipped. Loose files
            ' in the root are ignored.
            For Each installationPath In Directory.EnumerateDirectories(_rootPath, "*", SearchOption.TopDirectoryOnly).
                                             Where(Function(item) Not Path.GetFileName(item).StartsWith(".", StringComparison.Ordinal)).
                                             OrderBy(Function(item) item, StringComparer.Ordinal)
                cancellationToken.ThrowIfCancellationRequested()
                Try
                    Dim descriptor = _verifier.VerifyInstallation(installationPath, cancellationToken)
                    If Not String.Equals(Path.GetFileName(installationPath), descriptor.ManifestSha256, StringComparison.Ordinal) Then
                        Throw New RegulatoryContentPackException("PACK_INSTALLATION_NAME_MISMATCH",
                                                                 "The installed regulatory pack folder is not named by its manifest SHA-256.")
                    End If
                    snapshot.Packs.Add(descriptor)
                Catch ex As OperationCanceledException
                    Throw
                Catch ex As RegulatoryContentPackException
                    snapshot.Issues.Add(New RegulatoryContentPackCatalogIssue With {.InstallationPath = installationPath, .ErrorCode = ex.ErrorCode, .Message = ex.Message})
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    snapshot.Issues.Add(New RegulatoryContentPackCatalogIssue With {.InstallationPath = installationPath, .ErrorCode = "PACK_INSTALLATION_UNREADABLE", .Message = ex.Message})
                End Try
            Next
            Return snapshot
        End Function
    End Class
End Namespace
