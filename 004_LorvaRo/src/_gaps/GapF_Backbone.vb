' TEMPORARY SKELETON (issue 4, backbone criteria 7-11): replaced by the real members.

Namespace Ectd.Validation
Partial Friend NotInheritable Class EctdEuVc82BackboneValidator
    Private Shared Function ApplyCoverageIncomplete(criterionId As String, result As EctdEuVc82AssetValidationResult, coverageIncomplete As Boolean) As EctdEuVc82AssetValidationResult
        Throw New NotImplementedException()
    End Function
    Private Shared Function EnvelopeSelected(envelope As RawEnvelope, requireCountry As Boolean, requireSingleSubmission As Boolean, requireSubmissionType As Boolean, requireSubmissionUnitType As Boolean, requireProcedureType As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function
    Private Shared Function InspectXml(session As ValidationSession, sequence As EctdStoredSequence, relativePath As String, operationContext As DossierOperationContext) As XmlInspection
        Throw New NotImplementedException()
    End Function
    Private Shared Function NormalizeStoredPath(pathValue As String) As String
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateDeleteLeafHrefs(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateDtdConformance(session As ValidationSession, criterionId As String, regional As Boolean, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateFilename(session As ValidationSession, criterionId As String, relativePath As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateIndexChecksum(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateLeafChecksumTypes(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateLeafChecksums(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateLeafHrefTargets(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateLeafTitles(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateLowestLevelHeadings(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateModifiedTargetHistory(session As ValidationSession, criterionId As String, bestPractice As Boolean, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateNewLeafModifiedFiles(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidatePlacement(session As ValidationSession, criterionId As String, relativePath As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateRequiredLeafHrefs(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateRequiredModifiedFiles(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateSameCtdSection(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateSingleReplacementOrDeletion(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateUniqueLeafIds(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateUuidEnvelopeConsistency(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateUuidLifecycle(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateUuidShape(session As ValidationSession, criterionId As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateWellFormed(session As ValidationSession, criterionId As String, relativePath As String, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
    Private Shared Function ValidateXmlReference(session As ValidationSession, criterionId As String, relativePath As String, expectedValue As String, stylesheet As Boolean, findings As ICollection(Of EctdEuVc82AssetFinding), operationContext As DossierOperationContext) As EctdEuVc82AssetOutcome
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
