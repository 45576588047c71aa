' Builds and tracks the open project's session. A ProjectSession is a read-only snapshot of the
' context, metadata, where the metadata came from, and any older properties file still waiting to
' be archived. ProjectSessionService creates sessions on open, new project, refresh and save.
' Every path goes through CreateSession, which stamps the metadata's identity and the open state
' onto the context. ProjectSessionState holds the single current session under a lock. It swaps
' sessions by reference, so a caller that captured a session can tell whether another operation
' replaced it in the meantime. OpenSessionId is carried across refreshes and saves, so one open
' keeps one id.
Imports System.Data.SQLite
Imports System.IO

Public NotInheritable Class ProjectSession

    Friend Sub New(context As ProjectContext, metadata As ProjectMetadataRecord, metadataSource As ProjectSessionMetadataSource, legacyPropertiesMigrationSourcePath As String, Optional openSessionId As String = Nothing)
        If context Is Nothing Then
            Throw New ArgumentNullException(NameOf(context))
        End If
        If metadata Is Nothing Then
            Throw New ArgumentNullException(NameOf(metadata))
        End If

        Me.Context = context
        Me.Metadata = metadata
        Me.MetadataSource = metadataSource
        ' A null or whitespace path becomes an empty string here, which is what
        ' RequiresLegacyPropertiesArchive tests.
        Me.LegacyPropertiesMigrationSourcePath = NormalizePath(legacyPropertiesMigrationSourcePath)
        ' Without a supplied id, a new GUID is formatted as 32 hex digits with no hyphens.
        Me.OpenSessionId = If(openSessionId, Guid.NewGuid().ToString("N"))
    End Sub

    Public ReadOnly Property Context As ProjectContext
    Public ReadOnly Property OpenSessionId As String
    Public ReadOnly Property Metadata As ProjectMetadataRecord
    Public ReadOnly Property MetadataSource As ProjectSessionMetadataSource
    Public ReadOnly Property LegacyPropertiesMigrationSourcePath As String

    Public ReadOnly Property RequiresLegacyPropertiesArchive As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(Me.LegacyPropertiesMigrationSourcePath)
        End Get
    End Property

    Public ReadOnly Property ShouldMarkProjectDirtyForMigration As Boolean
        Get
            ' A read-only context never asks to be marked dirty, even when an archive is pending,
            ' because it cannot be saved.
            Return Me.RequiresLegacyPropertiesArchive AndAlso Not Me.Context.IsReadOnly
        End Get
    End Property

    Private Shared Function NormalizePath(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

End Class

Public NotInheritable Class ProjectSessionService

    Private Sub New()
    End Sub

    Public Shared Function HasRecognizableMetadata(context As ProjectContext, legacyPropertiesPath As String) As Boolean
        If context Is Nothing Then
            Throw New ArgumentNullException(NameOf(context))
        End If

        ' Database metadata is only checked when the context has a database path. Otherwise the
        ' answer rests on finding an older properties file, either the given path or
        ' PRSYS\old_projectproperties.xml.
        If context.HasDatabasePath AndAlso ProjectMetadataStore.DatabaseFileHasMetadata(context.DatabasePath) Then
            Return True
        End If

        Return Not String.IsNullOrWhiteSpace(ResolveLegacyPropertiesPath(context, legacyPropertiesPath))
    End Function

    Public Shared Function PrepareOpen(
    context As ProjectContext,
    legacyPropertiesPath As String,
    legacyMetadataReader As Func(Of String, ProjectMetadataRecord),
    Optional databaseConnection As SQLiteConnection = Nothing) As ProjectSession
        If context Is Nothing Then
            Throw New ArgumentNullException(NameOf(context))
        End If

        ' Without a connection the database file is read through the context. With a connection,
        ' that open connection is used instead.
        Dim metadata = If(
            databaseConnection Is Nothing,
            ProjectMetadataStore.ReadFromDatabaseFile(context),
            ProjectMetadataStore.Read(databaseConnection, Nothing))

        Dim metadataSource As ProjectSessionMetadataSource
        Dim migrationSourcePath = String.Empty

        ' Database metadata wins. A projectproperties.xml still in the project root is recorded as
        ' the migration source so the next save archives it, even though its content is not read.
        If metadata IsNot Nothing Then
            metadataSource = ProjectSessionMetadataSource.Database

            Dim rootLegacyPropertiesPath = GetRootLegacyPropertiesPath(context)
            If Not String.IsNullOrWhiteSpace(rootLegacyPropertiesPath) AndAlso File.Exists(rootLegacyPropertiesPath) Then
                migrationSourcePath = rootLegacyPropertiesPath
            End If
        Else
            ' Returns Nothing, not an exception, when neither database metadata nor an older
            ' properties file is found, or when the reader yields nothing. Callers must handle a
            ' null session.
            Dim resolvedLegacyPropertiesPath = ResolveLegacyPropertiesPath(context, legacyPropertiesPath)
            If String.IsNullOrWhiteSpace(resolvedLegacyPropertiesPath) Then
                Return Nothing
            End If
            ' The reader is only required on this branch. A caller whose project has database
            ' metadata may pass Nothing for it.
            If legacyMetadataReader Is Nothing Then
                Throw New ArgumentNullException(NameOf(legacyMetadataReader))
            End If

            metadata = legacyMetadataReader(resolvedLegacyPropertiesPath)
            If metadata Is Nothing Then
                Return Nothing
            End If

            metadataSource = ProjectSessionMetadataSource.LegacyXml
            migrationSourcePath = resolvedLegacyPropertiesPath
        End If

        Return CreateSession(context, metadata, metadataSource, migrationSourcePath)
    End Function

    Public Shared Function CreateFromLegacy(context As ProjectContext, metadata As ProjectMetadataRecord, legacyPropertiesPath As String) As ProjectSession
        If context Is Nothing Then
            Throw New ArgumentNullException(NameOf(context))
        End If
        If metadata Is Nothing Then
            Throw New ArgumentNullException(NameOf(metadata))
        End If

        ' The given path is normalized, not checked for existence. Any non-blank value makes the
        ' session require an archive on its next save.
        Return CreateSession(context, metadata, ProjectSessionMetadataSource.LegacyXml, legacyPropertiesPath)
    End Function

    Public Shared Function CreateNew(context As ProjectContext, metadata As ProjectMetadataRecord) As ProjectSession
        If context Is Nothing Then
            Throw New ArgumentNullException(NameOf(context))
        End If
        If metadata Is Nothing Then
            Throw New ArgumentNullException(NameOf(metadata))
        End If

        ' A new project has no migration source, so it never requires an archive.
        Return CreateSession(context, metadata, ProjectSessionMetadataSource.NewProject, String.Empty)
    End Function

    Public Shared Function Refresh(currentSession As ProjectSession, context As ProjectContext, metadata As ProjectMetadataRecord) As ProjectSession
        If currentSession Is Nothing Then
            Throw New ArgumentNullException(NameOf(currentSession))
        End If
        If context Is Nothing Then
            Throw New ArgumentNullException(NameOf(context))
        End If
        If metadata Is Nothing Then
            Throw New ArgumentNullException(NameOf(metadata))
        End If

        ' Only the context and metadata change. The metadata source, pending migration path and
        ' OpenSessionId are copied from the current session.
        Return CreateSession(
        context,
        metadata,
        currentSession.MetadataSource,
        currentSession.LegacyPropertiesMigrationSourcePath,
        currentSession.OpenSessionId)
    End Function

    Public Shared Function CompleteSuccessfulSave(currentSession As ProjectSession, sourceContext As ProjectContext, targetContext As ProjectContext, savedMetadata As ProjectMetadataRecord) As ProjectSession
        If sourceContext Is Nothing Then
            Throw New ArgumentNullException(NameOf(sourceContext))
        End If
        If targetContext Is Nothing Then
            Throw New ArgumentNullException(NameOf(targetContext))
        End If
        If savedMetadata Is Nothing Then
            Throw New ArgumentNullException(NameOf(savedMetadata))
        End If
        ' The target needs a folder because both the archive and the file migration below write
        ' into it. The source folder may be blank, in which case the migration returns without
        ' doing anything.
        If Not targetContext.HasProjectFolder Then
            Throw New ArgumentException("Target project context must contain a project folder.", NameOf(targetContext))
        End If

        ' With no current session, no archive is made, and the returned session gets a fresh
        ' OpenSessionId.
        If currentSession IsNot Nothing AndAlso currentSession.RequiresLegacyPropertiesArchive Then
            ' The archive is written under the target folder's PRSYS, the same folder
            ' ProjectServiceFileStorage uses, so a save to a new folder places it there.
            ProjectMetadataStore.ArchiveLegacyProjectPropertiesFile(
            currentSession.LegacyPropertiesMigrationSourcePath,
            targetContext.ProjectFolder,
            "PRSYS")
        End If

        ProjectServiceFileStorage.MigrateLegacyProjectFilesAfterSuccessfulSave(
        sourceContext.ProjectFolder,
        targetContext.ProjectFolder)

        ' The result records the database as the source and has no migration path, so
        ' RequiresLegacyPropertiesArchive is False after any successful save.
        Return CreateSession(
        targetContext,
        savedMetadata,
        ProjectSessionMetadataSource.Database,
        String.Empty,
        currentSession?.OpenSessionId)
    End Function

    Private Shared Function CreateSession(
    context As ProjectContext,
    metadata As ProjectMetadataRecord,
    metadataSource As ProjectSessionMetadataSource,
    migrationSourcePath As String,
    Optional openSessionId As String = Nothing) As ProjectSession
        ' The identity and open state are reapplied on every creation, including refreshes, so
        ' they always follow the metadata passed in.
        Dim openContext = context _
        .WithProjectIdentity(metadata.ProjectGuid, metadata.RcCountryCode2) _
        .WithOpenState(True)

        Return New ProjectSession(openContext, metadata, metadataSource, migrationSourcePath, openSessionId)
    End Function

    Private Shared Function GetRootLegacyPropertiesPath(context As ProjectContext) As String
        If Not context.HasProjectFolder Then
            Return String.Empty
        End If
        Return Path.Combine(context.ProjectFolder, "projectproperties.xml")
    End Function

    Private Shared Function ResolveLegacyPropertiesPath(context As ProjectContext, legacyPropertiesPath As String) As String
        ' An explicit path wins only if the file exists. Otherwise the archived copy under PRSYS
        ' is tried. An empty string means none was found.
        If Not String.IsNullOrWhiteSpace(legacyPropertiesPath) AndAlso File.Exists(legacyPropertiesPath) Then
            Return legacyPropertiesPath
        End If

        If context Is Nothing OrElse Not context.HasProjectFolder Then
            Return String.Empty
        End If

        Dim archivedPath = Path.Combine(context.ProjectFolder, "PRSYS", "old_projectproperties.xml")
        If File.Exists(archivedPath) Then
            Return archivedPath
        End If

        Return String.Empty
    End Function

End Class

''' <summary>
''' Holds the current session for the application. Every read and write of _current happens inside
''' SyncLock on _syncRoot.
''' </summary>
Public NotInheritable Class ProjectSessionState

    Private ReadOnly _syncRoot As New Object()
    Private _current As ProjectSession

    Public ReadOnly Property Current As ProjectSession
        Get
            SyncLock _syncRoot
                Return _current
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property HasCurrent As Boolean
        Get
            ' The value can change right after it is read, so callers that act on the session
            ' should capture Current once and use that reference.
            Return Me.Current IsNot Nothing
        End Get
    End Property

    Public Sub Activate(session As ProjectSession)
        If session Is Nothing Then
            Throw New ArgumentNullException(NameOf(session))
        End If

        SyncLock _syncRoot
            _current = session
        End SyncLock
    End Sub

    ''' <summary>
    ''' Rebuilds the session through Refresh with a context that differs only in its read-only flag.
    ''' The result can change ShouldMarkProjectDirtyForMigration. Throws InvalidOperationException
    ''' when no session is active.
    ''' </summary>
    Public Function UpdateReadOnlyState(isReadOnly As Boolean) As ProjectSession
        SyncLock _syncRoot
            EnsureCurrentSession()
            _current = ProjectSessionService.Refresh(
            _current,
            _current.Context.WithReadOnlyState(isReadOnly),
            _current.Metadata)
            Return _current
        End SyncLock
    End Function

    Public Function UpdateMetadata(metadata As ProjectMetadataRecord) As ProjectSession
        If metadata Is Nothing Then
            Throw New ArgumentNullException(NameOf(metadata))
        End If

        SyncLock _syncRoot
            EnsureCurrentSession()
            _current = ProjectSessionService.Refresh(_current, _current.Context, metadata)
            Return _current
        End SyncLock
    End Function

    ''' <summary>
    ''' A caller captures Current, does its work, then installs the replacement only if the same
    ''' instance is still current. A swap by another caller in the meantime causes a throw rather
    ''' than a silent overwrite.
    ''' </summary>
    Public Function Replace(expectedCurrent As ProjectSession, replacement As ProjectSession) As ProjectSession
        If expectedCurrent Is Nothing Then
            Throw New ArgumentNullException(NameOf(expectedCurrent))
        End If
        If replacement Is Nothing Then
            Throw New ArgumentNullException(NameOf(replacement))
        End If

        SyncLock _syncRoot
            If Not Object.ReferenceEquals(_current, expectedCurrent) Then
                Throw New InvalidOperationException("The current project session changed during the operation.")
            End If

            _current = replacement
            Return _current
        End SyncLock
    End Function

    ''' <summary>
    ''' Same as Replace, except expectedCurrent may be Nothing. CompareExchange(Nothing, s) succeeds
    ''' only while no session is active.
    ''' </summary>
    Public Function CompareExchange(expectedCurrent As ProjectSession, replacement As ProjectSession) As ProjectSession
        If replacement Is Nothing Then
            Throw New ArgumentNullException(NameOf(replacement))
        End If

        SyncLock _syncRoot
            If Not Object.ReferenceEquals(_current, expectedCurrent) Then
                Throw New InvalidOperationException("The current project session changed during the operation.")
            End If

            _current = replacement
            Return _current
        End SyncLock
    End Function

    ''' <summary>
    ''' Unlike Replace, a mismatch returns False instead of throwing, leaving the newer session in
    ''' place.
    ''' </summary>
    Public Function Reset(expectedCurrent As ProjectSession) As Boolean
        If expectedCurrent Is Nothing Then
            Throw New ArgumentNullException(NameOf(expectedCurrent))
        End If

        SyncLock _syncRoot
            If Not Object.ReferenceEquals(_current, expectedCurrent) Then
                Return False
            End If

            _current = Nothing
            Return True
        End SyncLock
    End Function

    Public Sub Reset()
        SyncLock _syncRoot
            _current = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads _current without taking the lock itself, so it is only called from inside SyncLock
    ''' _syncRoot.
    ''' </summary>
    Private Sub EnsureCurrentSession()
        If _current Is Nothing Then
            Throw New InvalidOperationException("No project session is active.")
        End If
    End Sub

End Class
