' TEMPORARY SKELETON: replaced by the real classes.
Imports System.Data.SQLite
Imports LorvaRo.ApplicationServices

Namespace Automation
Friend NotInheritable Class HeadlessProjectDatabaseInitializer
    Public Shared Function Initialize(databasePath As String, initialData As DataTable, defaultDatabasePath As String, applicationVersion As String, workspace As ProjectDatabaseWorkspace) As SQLiteConnection
        Throw New NotImplementedException()
    End Function
End Class

Friend NotInheritable Class EnvironmentCapabilitiesService
    Public Shared Function GetCapabilities(assetDirectory As String) As EnvironmentCapabilitiesResult
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
