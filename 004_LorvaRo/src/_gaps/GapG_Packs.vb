' TEMPORARY SKELETON (issue 5): replaced by the real classes.
Imports System.Threading

Namespace RegulatoryPacks
Public Class RegulatoryContentPackVerifier
    Public Sub New(applicationVersion As Version, limits As RegulatoryContentPackLimits)
    End Sub
End Class
Public Class RegulatoryContentPackCatalog
    Public Sub New(verifier As RegulatoryContentPackVerifier, rootPath As String)
    End Sub
    Public Function InspectInstalled(Optional cancellationToken As CancellationToken = Nothing) As RegulatoryContentPackCatalogSnapshot
        Throw New NotImplementedException()
    End Function
    Public Shared Function ResolveRootPath(rootPath As String) As String
        Throw New NotImplementedException()
    End Function
End Class
Friend Class RegulatoryContentPackInstaller
    Public Sub New(verifier As RegulatoryContentPackVerifier, rootPath As String)
    End Sub
    Public Function Install(packagePath As String, Optional cancellationToken As CancellationToken = Nothing) As RegulatoryContentPackInstallResult
        Throw New NotImplementedException()
    End Function
End Class
Friend Class EctdEuModule1PolicyLoader
    Public Function LoadFromBytes(content As Byte()) As EctdEuModule1Policy
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
