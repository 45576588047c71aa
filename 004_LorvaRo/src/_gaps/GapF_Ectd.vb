' TEMPORARY SKELETON (issue 4): replaced by the real classes.
Imports System.Data.SQLite

Namespace Ectd
Friend NotInheritable Class EctdSequencePackageService
    Public Shared Function Build(request As EctdSequencePackageRequest, context As DossierOperationContext) As EctdSequencePackageResult
        Throw New NotImplementedException()
    End Function
    Public Shared Function BuildModifiedFile(sourceXmlVirtualPath As String, target As EctdAuthoringLeafTargetIdentity) As String
        Throw New NotImplementedException()
    End Function
    Public Shared Function ComputeMd5(pathValue As String, context As DossierOperationContext) As String
        Throw New NotImplementedException()
    End Function
    Public Shared Function ComputeSha256(pathValue As String, context As DossierOperationContext) As String
        Throw New NotImplementedException()
    End Function
    Public Shared Sub CopyVerifiedDocument(sourcePath As String, destinationPath As String, document As EctdAuthoringDocumentReference, leafId As String, context As DossierOperationContext)
        Throw New NotImplementedException()
    End Sub
    Public Shared Sub EnsureNoReparsePoints(rootPath As String, pathValue As String)
        Throw New NotImplementedException()
    End Sub
    Public Shared Function IsStrictlyInside(rootPath As String, pathValue As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Shared Function NormalizeSafeRelativePath(value As String, errorCode As String) As String
        Throw New NotImplementedException()
    End Function
    Public Shared Function NormalizeVirtualPath(value As String) As String
        Throw New NotImplementedException()
    End Function
    Public Shared Function OperationText(operation As EctdLeafOperation) As String
        Throw New NotImplementedException()
    End Function
    Public Shared Function ResolveProjectReceipt(projectFolder As String, sequenceId As String, document As EctdAuthoringDocumentReference, leafId As String) As String
        Throw New NotImplementedException()
    End Function
End Class

Friend NotInheritable Class EctdEuModule1AuthoringService
    Public Shared Function MarkValidated(projectFolder As String, sequenceId As String, expectedSequenceRevision As Long, expectedDraftRevision As Long, expectedDataSha256 As String, binding As EctdSequencePackBinding, context As DossierOperationContext) As EctdEuModule1Draft
        Throw New NotImplementedException()
    End Function
    Public Shared Function ReadCurrentApplicationIdentifierForContinuity(row As EctdEuModule1DraftRow) As String
        Throw New NotImplementedException()
    End Function
    Public Shared Function ReadDraft(projectFolder As String, sequenceId As String, context As DossierOperationContext) As EctdEuModule1Draft
        Throw New NotImplementedException()
    End Function
    Public Shared Function ReadStoredApplicationIdentifierForContinuity(row As EctdEuModule1DraftRow) As String
        Throw New NotImplementedException()
    End Function
    Public Shared Sub RestoreEditCheckpoint(connection As SQLiteConnection, transaction As SQLiteTransaction, currentRow As EctdEuModule1DraftRow, checkpointRow As EctdEuModule1DraftRow, newRevision As Long, nowUtc As DateTimeOffset)
        Throw New NotImplementedException()
    End Sub
End Class

Friend NotInheritable Class EctdWorkspaceStorage
    Public Shared Function DraftBoundary(projectFolder As String, sequenceId As String, relativePath As String, sequence As EctdAuthoringSequence) As String
        Throw New NotImplementedException()
    End Function
    Public Shared Function DraftFolder(projectFolder As String, sequence As EctdAuthoringSequence) As String
        Throw New NotImplementedException()
    End Function
    Public Shared Function ResolveImportedDocument(snapshot As EctdProjectSnapshot, leaf As EctdStoredLeaf) As String
        Throw New NotImplementedException()
    End Function
    Public Shared Sub VerifyFile(pathValue As String, expectedSha256 As String, expectedLength As Long, verifySha256 As Boolean)
        Throw New NotImplementedException()
    End Sub
End Class
End Namespace

