' TEMPORARY SKELETON (issue 6): replaced by the real classes.
Imports System.Data.SQLite

Friend NotInheritable Class DossierFileStateCatalog
    Public Shared Function GetDiagnosticImageIndex(state As DossierFileDiagnosticState) As Integer
        Throw New NotImplementedException()
    End Function
    Public Shared Function GetLifecycleImageIndex(state As DossierFileLifecycleState) As Integer
        Throw New NotImplementedException()
    End Function
    Public Shared Function GetSelectedImageIndex(imageIndex As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Shared Function IsDiagnosticImageIndex(imageIndex As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Shared Function IsIntegrityCheckImageIndex(imageIndex As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Shared Function IsSectionImageIndex(imageIndex As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Shared Function ResolveDiagnostic(legacyImageIndex As Integer) As DossierFileDiagnosticState
        Throw New NotImplementedException()
    End Function
    Public Shared Function ResolveIntegrityDiagnostic(integrityOk As Boolean, primaryHash As String, fileSaveAs As String) As DossierFileDiagnosticState
        Throw New NotImplementedException()
    End Function
    Public Shared Function ResolveLegacy(imageIndex As Integer, selectedImageIndex As Integer) As DossierFileState
        Throw New NotImplementedException()
    End Function
    Public Shared Function ResolveNodeKind(underlyingImageIndex As Integer) As DossierFileNodeKind
        Throw New NotImplementedException()
    End Function
End Class

Friend NotInheritable Class DossierFileOperationStore
    Public Shared Sub BackfillLegacyReplaces(connection As SQLiteConnection, transaction As SQLiteTransaction)
        Throw New NotImplementedException()
    End Sub
    Public Shared Sub EnsureSchema(connection As SQLiteConnection, transaction As SQLiteTransaction)
        Throw New NotImplementedException()
    End Sub
End Class

Friend Class DossierStructureEditSession
    Public Shared Function TextOf(row As DataRow, columnName As String) As String
        Throw New NotImplementedException()
    End Function
End Class
