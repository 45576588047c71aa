Option Strict On
Option Explicit On

Imports System
Imports System.IO

Public Module FileLockErrorPolicy

    Private Const ErrorSharingViolation As Integer = 32
    Private Const ErrorLockViolation As Integer = 33

    Public Function IsFileLockContention(ByVal ex As Exception) As Boolean
        Dim ioEx As IOException = TryCast(ex, IOException)
        If ioEx Is Nothing Then
            Return False
        End If

        ' The Win32 error code sits in the low 16 bits of an I/O HResult.
        Dim win32Code As Integer = ioEx.HResult And &HFFFF
        Return win32Code = ErrorSharingViolation OrElse win32Code = ErrorLockViolation
    End Function

End Module
