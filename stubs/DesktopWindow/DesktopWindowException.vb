' Part of the STAND-IN for the desktop window, which is not in the repository (see Program.vb).
Option Strict On
Option Explicit On

''' <summary>
''' A project the window cannot open; Code and ExitCode follow the CLI (3 conflict, 4 operational).
''' </summary>
Friend NotInheritable Class DesktopWindowException
    Inherits Exception

    Public Sub New(code As String, message As String, exitCode As Integer)
        MyBase.New(message)
        Me.Code = code
        Me.ExitCode = exitCode
    End Sub

    Public ReadOnly Property Code As String
    Public ReadOnly Property ExitCode As Integer
End Class
