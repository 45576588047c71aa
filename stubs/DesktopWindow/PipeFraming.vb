' Part of the STAND-IN for the desktop window, which is not in the repository (see Program.vb).
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' One message on a pipe: a 4-byte Int32 length in native byte order (BitConverter), then that
''' many bytes of UTF-8 JSON, as ProjectCloseService and EacdossierMcpBridge write and read it.
''' </summary>
Friend NotInheritable Class PipeFraming

    Private Sub New()
    End Sub

    ''' <summary>Nothing when the peer closed the pipe before a whole message arrived.</summary>
    Public Shared Async Function ReadAsync(stream As Stream, maximumLength As Integer, cancellationToken As CancellationToken) As Task(Of String)
        Dim header(3) As Byte
        If Await stream.ReadAtLeastAsync(header, 4, False, cancellationToken).ConfigureAwait(False) < 4 Then Return Nothing
        Dim length = BitConverter.ToInt32(header, 0)
        If length <= 0 OrElse length > maximumLength Then Throw New InvalidDataException("Pipe message length is invalid.")
        Dim body(length - 1) As Byte
        If Await stream.ReadAtLeastAsync(body, length, False, cancellationToken).ConfigureAwait(False) < length Then Return Nothing
        Return Encoding.UTF8.GetString(body)
    End Function

    Public Shared Async Function WriteAsync(stream As Stream, message As String, cancellationToken As CancellationToken) As Task
        Dim body = Encoding.UTF8.GetBytes(message)
        Await stream.WriteAsync(BitConverter.GetBytes(body.Length), cancellationToken).ConfigureAwait(False)
        Await stream.WriteAsync(body, cancellationToken).ConfigureAwait(False)
        Await stream.FlushAsync(cancellationToken).ConfigureAwait(False)
    End Function

End Class
