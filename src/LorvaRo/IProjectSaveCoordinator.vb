' Friend contract that coordinates a project save against a SQLite database for one target
' ProjectContext. Its methods cover the save from database initialization through metadata, model
' synchronization, history and log archiving to persisting, session completion and a final
' persist. Every method takes an optional diagnostic scope.
Imports System.Data.SQLite

Friend Interface IProjectSaveCoordinator
    ReadOnly Property DatabasePath As String

    ReadOnly Property ArchiveDatabasePath As String

    ReadOnly Property TargetContext As ProjectContext

    Function InitializeDatabase(currentTree As DataTable,
                                Optional defaultDatabasePath As String = Nothing,
                                Optional applicationVersion As String = Nothing,
                                Optional diagnosticScope As DossierDiagnosticScope = Nothing) As SQLiteConnection

    Sub SaveMetadata(metadata As ProjectMetadataRecord, Optional diagnosticScope As DossierDiagnosticScope = Nothing)

    ''' <summary>
    ''' Takes a callback of type Action(Of SQLiteConnection) for pending replacement links;
    ''' destructive tree reduction stays off unless True is passed.
    ''' </summary>
    Function SynchronizeDatabaseModel(currentTree As DataTable,
                                      sequences As IEnumerable(Of ProjectSequenceSaveRecord),
                                      pendingReplacementLinkApplier As Action(Of SQLiteConnection),
                                      Optional applicationVersion As String = Nothing,
                                      Optional diagnosticScope As DossierDiagnosticScope = Nothing,
                                      Optional allowDestructiveTreeReduction As Boolean = False) As ProjectDatabaseTreeSyncResult

    Sub WriteSaveHistory(request As ProjectSaveHistoryRequest, Optional diagnosticScope As DossierDiagnosticScope = Nothing)

    Sub ArchiveLogs(Optional diagnosticScope As DossierDiagnosticScope = Nothing)

    Sub PersistBeforeSessionCompletion(Optional diagnosticScope As DossierDiagnosticScope = Nothing)

    ''' <summary>
    ''' Returns the ProjectSession produced by completing the session.
    ''' </summary>
    Function CompleteSession(Optional diagnosticScope As DossierDiagnosticScope = Nothing) As ProjectSession

    Sub PersistFinal(Optional diagnosticScope As DossierDiagnosticScope = Nothing)
End Interface
