Option Strict On
Option Explicit On

Imports System
Imports System.IO

Public Module FileLockErrorPolicy

    Private Const ErrorSharingViolation As Integer = 32
    Private Const ErrorLockViolation As Integer = 33
    ' On Linux .NET reports a held FileShare lock with the raw errno EWOULDBLOCK (11) as HResult.
    Private Const ErrnoWouldBlock As Integer = 11

    Public Function IsFileLockContention(ByVal ex As Exception) As Boolean
        Dim ioEx As IOException = TryCast(ex, IOException)
        If ioEx Is Nothing Then
            Return False
        End If

        ' The Win32 error code sits in the low 16 bits of an I/O HResult.
        Dim win32Code As Integer = ioEx.HResult And &HFFFF
        Return win32Code = ErrorSharingViolation OrElse win32Code = ErrorLockViolation OrElse ioEx.HResult = ErrnoWouldBlock
    End Function

End Module
