' Manages installed regulatory content packs under one storage root and reports their state as an
' immutable snapshot. ReadState first installs every bundled .arspack file from an optional
' bundled folder into that root, then inspects the installed catalog. It returns the packs
' together with the bundled-install issues, followed by the catalog issues. Install puts a single
' package into the same root without touching the bundled folder. The installer, catalog and
' verifier are created fresh on each call from the version and limits fixed at construction.
Imports LorvaRo.RegulatoryPacks
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.IO

Namespace RegulatoryPacks
    ''' <summary>
    ''' Result of ReadState; the lists are copied at construction, so later changes to the source
    ''' collections do not show through.
    ''' </summary>
    Public NotInheritable Class RegulatoryPackManagerSnapshot

        Public ReadOnly Property StorageRoot As String
        Public ReadOnly Property CatalogInspected As Boolean
        Public ReadOnly Property Packs As IReadOnlyList(Of RegulatoryContentPackDescriptor)
        Public ReadOnly Property Issues As IReadOnlyList(Of RegulatoryContentPackCatalogIssue)
        ''' <summary>
        ''' Installing is offered only once the catalog has been inspected; ReadState always builds
        ''' the snapshot with True.
        ''' </summary>
        Public ReadOnly Property CanInstall As Boolean
            Get
                Return CatalogInspected
            End Get
        End Property

        Public Sub New(storageRoot As String,
                       catalogInspected As Boolean,
                       packs As IEnumerable(Of RegulatoryContentPackDescriptor),
                       issues As IEnumerable(Of RegulatoryContentPackCatalogIssue))
            ' A null root is stored as an empty string, so this property never returns Nothing.
            Me.StorageRoot = If(storageRoot, String.Empty)
            Me.CatalogInspected = catalogInspected
            Me.Packs = Freeze(packs)
            Me.Issues = Freeze(issues)
        End Sub

        ''' <summary>
        ''' Copies the sequence into a read-only list; a null input becomes an empty list, so Packs
        ''' and Issues are never Nothing.
        ''' </summary>
        Private Shared Function Freeze(Of T)(values As IEnumerable(Of T)) As IReadOnlyList(Of T)
            Return New ReadOnlyCollection(Of T)(If(values, Enumerable.Empty(Of T)()).ToList())
        End Function

    End Class

    Public NotInheritable Class RegulatoryPackManagerBackend
        Implements IRegulatoryPackManagerBackend

        ''' <summary>
        ''' Version handed to every verifier this class creates.
        ''' </summary>
        Private ReadOnly _applicationVersion As Version
        Private ReadOnly _rootPath As String
        ''' <summary>
        ''' Full path of the folder scanned for bundled packs, or empty when none was given.
        ''' </summary>
        Private ReadOnly _bundledRootPath As String
        Private ReadOnly _limits As RegulatoryContentPackLimits

        Public ReadOnly Property StorageRoot As String Implements IRegulatoryPackManagerBackend.StorageRoot
            Get
                Return _rootPath
            End Get
        End Property

        Public Sub New(Optional applicationVersion As Version = Nothing,
                       Optional rootPath As String = Nothing,
                       Optional limits As RegulatoryContentPackLimits = Nothing,
                       Optional bundledRootPath As String = Nothing)
            ' Without an explicit version, the assembly version of this class is used.
            Me._applicationVersion = If(applicationVersion, GetType(RegulatoryPackManagerBackend).Assembly.GetName().Version)
            ' Resolved once here; the same value is passed to every installer and catalog this
            ' class creates.
            Me._rootPath = RegulatoryContentPackCatalog.ResolveRootPath(rootPath)
            Me._limits = If(limits, New RegulatoryContentPackLimits())
            ' Blank or null input yields an empty string, which InstallBundledPacks treats as no
            ' bundled folder.
            Me._bundledRootPath = NormalizeOptionalDirectory(bundledRootPath)
        End Sub

        Public Function ReadState(Optional cancellationToken As CancellationToken = Nothing) _
                                As RegulatoryPackManagerSnapshot Implements IRegulatoryPackManagerBackend.ReadState
            ' Cancellation is checked before any installation work starts.
            cancellationToken.ThrowIfCancellationRequested()
            ' Bundled installs into the same root finish before the catalog inspection below runs,
            ' and every call repeats them.
            Dim bundledIssues = InstallBundledPacks(cancellationToken)
            Dim catalog = CreateCatalog().InspectInstalled(cancellationToken)
            ' Bundled issues come first, then catalog issues, in one list.
            Dim issues = New List(Of RegulatoryContentPackCatalogIssue)(bundledIssues)
            issues.AddRange(catalog.Issues)
            ' CatalogInspected is always True here, so every snapshot from this method has
            ' CanInstall True; failures in InspectInstalled are not caught and propagate.
            Return New RegulatoryPackManagerSnapshot(_rootPath, True, catalog.Packs, issues)
        End Function

        Public Function Install(packagePath As String,
                                Optional cancellationToken As CancellationToken = Nothing) _
                                As RegulatoryContentPackInstallResult Implements IRegulatoryPackManagerBackend.Install
            cancellationToken.ThrowIfCancellationRequested()
            ' Only the given package is installed; bundled packs are not processed, and the
            ' installer's result is returned unchanged.
            Return New RegulatoryContentPackInstaller(New RegulatoryContentPackVerifier(_applicationVersion, _limits), _rootPath).Install(packagePath, cancellationToken)
        End Function

        ''' <summary>
        ''' Installs each bundled pack and turns expected failures into catalog issues instead of
        ''' aborting the whole read.
        ''' </summary>
        Private Function InstallBundledPacks(cancellationToken As CancellationToken) _
                                           As List(Of RegulatoryContentPackCatalogIssue)
            Dim issues = New List(Of RegulatoryContentPackCatalogIssue)()
            ' If no bundled folder is set or the folder is absent, there is nothing to install and
            ' no issue is reported.
            If _bundledRootPath.Length = 0 OrElse Not Directory.Exists(_bundledRootPath) Then
                Return issues
            End If

            Dim installer = New RegulatoryContentPackInstaller(New RegulatoryContentPackVerifier(_applicationVersion, _limits), _rootPath)
            ' Only top-level .arspack files are taken. The sort ignores case first and then breaks
            ' ties ordinally, which fixes the order. For example, B.arspack and b.arspack tie when
            ' case is ignored, and the ordinal pass puts B first because uppercase letters have
            ' lower code points.
            For Each packagePath As String In Directory.EnumerateFiles(_bundledRootPath, "*.arspack", SearchOption.TopDirectoryOnly).
                                                      OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase).
                                                      ThenBy(Function(item) item, StringComparer.Ordinal)
                ' Checked between files, so a cancel stops before the next package.
                cancellationToken.ThrowIfCancellationRequested()
                Try
                    installer.Install(packagePath, cancellationToken)
                Catch exception As OperationCanceledException
                    Throw
                Catch exception As RegulatoryContentPackException
                    issues.Add(New RegulatoryContentPackCatalogIssue With {.InstallationPath = packagePath,
                                                                           .ErrorCode = String.Concat("BUNDLED_", exception.ErrorCode),
                                                                           .Message = exception.Message})
                Catch exception As Exception When TypeOf exception Is IOException OrElse
                                                  TypeOf exception Is UnauthorizedAccessException
                    issues.Add(New RegulatoryContentPackCatalogIssue With {.InstallationPath = packagePath,
                                                                           .ErrorCode = "BUNDLED_PACK_INSTALL_FAILED",
                                                                           .Message = exception.Message})
                End Try
            Next
            ' Empty when no bundled file raised a caught error.
            Return issues
        End Function

        Private Shared Function NormalizeOptionalDirectory(value As String) As String
            Dim trimmed = If(value, String.Empty).Trim()
            If trimmed.Length = 0 Then
                Return String.Empty
            Else
                ' Relative input is resolved against the current directory into an absolute path.
                Return Path.GetFullPath(trimmed)
            End If
        End Function

        ''' <summary>
        ''' Each catalog gets its own verifier, built from the same version and limits as the
        ''' installers.
        ''' </summary>
        Private Function CreateCatalog() As RegulatoryContentPackCatalog
            Return New RegulatoryContentPackCatalog(New RegulatoryContentPackVerifier(_applicationVersion, _limits), _rootPath)
        End Function

    End Class
End Namespace
