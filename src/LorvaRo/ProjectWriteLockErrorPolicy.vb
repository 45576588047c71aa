' Attaches the failure stage and file path of a project write-lock attempt to an exception's Data
' dictionary and reads them back. A null exception or a missing or non-string value yields the
' fallback or an empty string. It also sorts exceptions into failure kinds.
Imports System.IO

Public Module ProjectWriteLockErrorPolicy

    Private Const FailureStageKey As String = "ProjectWriteLockStage"
    Private Const FailurePathKey As String = "ProjectWriteLockPath"

    Public Sub RecordProjectWriteLockFailureDetails(
    ex As Exception,
    ByVal stage As String,
    ByVal filePath As String)
        ex.Data(FailureStageKey) = stage
        ex.Data(FailurePathKey) = filePath
    End Sub

    Public Function GetProjectWriteLockFailureStage(
    ex As Exception,
    Optional ByVal fallback As String = "") As String
        Return If(TryCast(ex?.Data(FailureStageKey), String),
            fallback)
    End Function

    Public Function GetProjectWriteLockFailurePath(ex As Exception) As String
        Return If(TryCast(ex?.Data(FailurePathKey), String),
            String.Empty)
    End Function

    Public Function ClassifyProjectWriteLockFailure(
    ex As Exception) As ProjectWriteLockFailureKind
        If ex Is Nothing Then
            Return ProjectWriteLockFailureKind.Unknown
        ElseIf TypeOf ex Is UnauthorizedAccessException Then
            Return ProjectWriteLockFailureKind.AccessDenied
        End If

        ' Only IOException and its subtypes reach the contention check. Every other exception
        ' type, apart from UnauthorizedAccessException, is Unknown.
        Dim ioException = TryCast(ex, IOException)
        If ioException Is Nothing Then
            Return ProjectWriteLockFailureKind.Unknown
        End If

        If FileLockErrorPolicy.IsFileLockContention(ioException) Then
            Return ProjectWriteLockFailureKind.Contention
        End If

        Return ProjectWriteLockFailureKind.FileSystemFailure
    End Function

End Module
