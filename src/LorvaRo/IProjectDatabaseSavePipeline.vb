' Friend contract for the database side of a project save, built on System.Data.SQLite. Initialize
' hands back a SQLiteConnection, and the pipeline exposes the database path and archive database
' path it works with.
Imports System.Data.SQLite

Friend Interface IProjectDatabaseSavePipeline
    ReadOnly Property DatabasePath As String

    ReadOnly Property ArchiveDatabasePath As String

    ''' <summary>
    ''' The default path, application version and scope are optional and pass Nothing when omitted.
    ''' </summary>
    Function Initialize(currentTree As DataTable,
                        Optional defaultDatabasePath As String = Nothing,
                        Optional applicationVersion As String = Nothing,
                        Optional diagnosticScope As DossierDiagnosticScope = Nothing) As SQLiteConnection

    ''' <summary>
    ''' Destructive tree reduction stays off unless the caller passes True.
    ''' </summary>
    Function SynchronizeTree(currentTree As DataTable,
                             Optional diagnosticScope As DossierDiagnosticScope = Nothing,
                             Optional allowDestructiveTreeReduction As Boolean = False) As ProjectDatabaseTreeSyncResult

    ''' <summary>
    ''' Reports the result of the save as a Boolean.
    ''' </summary>
    Function Save(Optional diagnosticScope As DossierDiagnosticScope = Nothing) As Boolean

    Function OwnsConnection(connection As SQLiteConnection) As Boolean
End Interface
