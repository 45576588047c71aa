' Plain request data with settable string properties, empty by default except the region and
' profile version.
Namespace Ectd
Public NotInheritable Class EctdProjectCreateRequest
    Public Property ProjectPath As String = String.Empty
    Public Property ProductName As String = String.Empty
    ''' <summary>
    ''' Defaults to "unknown" rather than empty, so an unset region still carries a non-empty value.
    ''' </summary>
    Public Property Region As String = "unknown"
    Public Property RegionalModuleVersion As String = String.Empty
    Public Property RegulatoryProfileVersion As String = "generic-import-v1"
End Class
End Namespace
