' TEMPORARY SKELETON: replaced by the real classes.
Imports System.Data.SQLite
Imports LorvaRo.ApplicationServices

Namespace Automation
Friend NotInheritable Class ProjectEditingService
    Public Shared Function Execute(request As ProjectChangesRequest, operationContext As DossierOperationContext, assetDirectory As String) As ProjectChangesResult
        Throw New NotImplementedException()
    End Function
End Class

Public NotInheritable Class RegulatoryReverseValidationService
    Public Shared Function Validate(request As RegulatoryReverseValidationRequest, assetDirectory As String, Optional context As DossierOperationContext = Nothing) As RegulatoryReverseValidationResult
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
