' TEMPORARY SKELETON: replaced by the real classes.
Imports System.Data.SQLite
Imports LorvaRo.ApplicationServices

Namespace Automation
Friend NotInheritable Class EnvironmentCapabilitiesService
    Public Shared Function GetCapabilities(assetDirectory As String) As EnvironmentCapabilitiesResult
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
