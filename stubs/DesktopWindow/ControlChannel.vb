' Part of the STAND-IN for the desktop window, which is not in the repository (see Program.vb).
Option Strict On
Option Explicit On

Imports System.IO
Imports System.IO.Pipes
Imports System.Text.Json
Imports System.Threading

''' <summary>
''' The window's project control pipe: one close-project request and one answer per connection.
''' </summary>
Friend NotInheritable Class ControlChannel

    ''' <summary>The limit ProjectCloseService applies to both directions.</summary>
    Private Const MaximumMessageLength As Integer = 1024 * 1024

    Private Sub New()
    End Sub

    ''' <summary>Cancels closing once a close is accepted and answered.</summary>
    Public Shared Async Function ServeAsync(window As DesktopProjectWindow, closing As CancellationTokenSource) As Task
        While Not closing.IsCancellationRequested
            Using pipe As New NamedPipeServerStream(window.ControlPipeName, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
                Try
                    Await pipe.WaitForConnectionAsync(closing.Token).ConfigureAwait(False)
                    Dim request = Await PipeFraming.ReadAsync(pipe, MaximumMessageLength, closing.Token).ConfigureAwait(False)
                    If request IsNot Nothing Then
                        Dim response = window.RequestClose(request)
                        Await PipeFraming.WriteAsync(pipe, JsonSerializer.Serialize(response), closing.Token).ConfigureAwait(False)
                        If response.CloseRequested Then closing.Cancel()
                    End If
                Catch ex As OperationCanceledException
                Catch ex As IOException
                    ' The caller went away or sent a malformed frame; the window stays open.
                Catch ex As JsonException
                End Try
            End Using
        End While
    End Function

End Class
