' TEMPORARY SKELETON: replaced by the real classes.
Imports System.Data.SQLite
Imports LorvaRo.ApplicationServices

Namespace Automation
Friend NotInheritable Class ProjectValidationService
    Public Shared Function Validate(request As ProjectValidationRequest) As ProjectValidationResult
        Throw New NotImplementedException()
    End Function
    Public Shared Function Validate(operationContext As DossierOperationContext, request As ProjectValidationRequest) As ProjectValidationResult
        Throw New NotImplementedException()
    End Function
End Class

Friend Enum SupportedRegulatoryXmlVersion
    V1_0 = 0
    V1_1 = 1
End Enum
End Namespace
