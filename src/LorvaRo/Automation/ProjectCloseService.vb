' Closes the application sessions that hold a project open. For each session it sends a close
' request over that session's named pipe, then polls project status until the session no longer
' appears. CloseProject validates the request, reads the initial status and picks lock owners by
' scope. It handles targets one at a time: a length-prefixed JSON exchange, a check of the reply,
' then a wait for the session to drop out of status. Each pipe exchange and each wait gets its own
' timeout linked to the caller's token. Errors come back as a failed result with a code, except
' caller cancellation, which is rethrown.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports System.Text.Json

Namespace Automation

    Public NotInheritable Class ProjectCloseService

        ''' <summary>
        ''' Upper bound on the payload bytes of both sent and received messages, 1,048,576 bytes,
        ''' not counting the four-byte length prefix.
        ''' </summary>
        Private Const MaximumMessageLength As Integer = 1024 * 1024

        ''' <summary>
        ''' Case-insensitive binding lets a reply with keys such as "success" fill the Success
        ''' property.
        ''' </summary>
        Private Shared ReadOnly ControlJsonOptions As New JsonSerializerOptions With {
            .PropertyNameCaseInsensitive = True
        }

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates a CloseProject operation context, passing Nothing as the second argument, and
        ''' delegates to the full overload.
        ''' </summary>
        Public Shared Function CloseProject(request As CloseProjectRequest) As CloseProjectResult
            Return CloseProject(DossierOperationContext.Create(DossierOperationKind.CloseProject, Nothing), request)
        End Function

        ''' <summary>
        ''' Throws only for a null context or caller cancellation. Every other problem, including a
        ''' null request, is returned as a result with Success False and ErrorInfo set.
        ''' </summary>
        Public Shared Function CloseProject(operationContext As DossierOperationContext, request As CloseProjectRequest) As CloseProjectResult
            If operationContext Is Nothing Then Throw New ArgumentNullException(NameOf(operationContext))

            operationContext.ThrowIfCancellationRequested()
            operationContext.Report("close.start", 0L, 0L, "")
            ' The result is built before any validation so that every Fail return still carries
            ' SaveRequested and Scope, even when request is Nothing.
            Dim result As New CloseProjectResult With {
                .SaveRequested = request IsNot Nothing AndAlso request.Save,
                .Scope = If(request?.Scope, "writer")
            }

            If request Is Nothing Then
                Return Fail(result, "INVALID_ARGUMENT", "Close request is required.")
            End If

            Try
                ' Any exception from path normalization becomes INVALID_PATH, with the exception
                ' message kept as details.
                result.ProjectPath = ProjectStatusService.NormalizeProjectPath(request.ProjectPath)
            Catch ex As Exception
                Return Fail(result, "INVALID_PATH", "Project path is invalid.", ex.Message)
            End Try

            ' Scope matching ignores case and surrounding spaces, so " ALL " becomes "all", and a
            ' blank or missing scope falls back to "writer".
            Dim scope As String = If(request.Scope, "").Trim().ToLowerInvariant()
            If scope = "" Then scope = "writer"
            result.Scope = scope

            If scope <> "writer" AndAlso scope <> "readers" AndAlso scope <> "all" Then
                Return Fail(result, "UNSUPPORTED_SCOPE", "Close scope must be writer, readers, or all.")
            End If

            ' The timeout applies to each pipe exchange and to each wait separately, not to the
            ' whole call. Two targets at 30 seconds could therefore take about 2 × (30 + 30) = 120
            ' seconds.
            If request.TimeoutSeconds < 1 OrElse request.TimeoutSeconds > 600 Then
                Return Fail(result, "INVALID_TIMEOUT", "Timeout must be between 1 and 600 seconds.")
            End If

            result.InitialStatus = ProjectStatusService.GetStatus(result.ProjectPath)
            If Not result.InitialStatus.Success Then
                Return Fail(result, "STATUS_FAILED", "The initial project status could not be read.", result.InitialStatus.ErrorInfo?.Message)
            End If

            If Not result.InitialStatus.ProjectExists Then
                Return Fail(result, "PROJECT_NOT_FOUND", "Project folder was not found.")
            End If

            If Not result.InitialStatus.ProjectValid Then
                Return Fail(result, "PROJECT_INVALID", "The folder is not a valid project.")
            End If

            ' With no targets the call succeeds at once with AlreadyClosed set and FinalStatus
            ' equal to the initial status. No pipe is opened.
            Dim targets As List(Of ProjectLockOwner) = GetTargets(result.InitialStatus, scope)
            result.TargetedSessions = targets.Count
            If targets.Count = 0 Then
                result.Success = True
                result.AlreadyClosed = True
                result.FinalStatus = result.InitialStatus
                result.CompletedAtUtc = DateTime.UtcNow
                Return result
            End If

            Try
                ' The first failing target ends the loop, so ClosedSessions counts only the
                ' sessions confirmed closed before that failure.
                For Each target As ProjectLockOwner In targets
                    ValidateTarget(target)

                    ' A session opened ReadOnly is always asked to close without saving, even when
                    ' request.Save is True.
                    Dim allowSave As Boolean = request.Save AndAlso Not IsReadOnlyOwner(target)
                    Dim response As ProjectControlCloseResponse =
                        CloseThroughControlChannelAsync(result.ProjectPath, target, allowSave, request.TimeoutSeconds, operationContext.CancellationToken).GetAwaiter().GetResult()

                    If response Is Nothing Then
                        Throw New ProjectCloseControlException("INVALID_CONTROL_RESPONSE", "The project control channel returned no response.")
                    End If
                    If Not response.Success Then
                        Throw New ProjectCloseControlException(
                            If(String.IsNullOrWhiteSpace(response.Code), "CLOSE_REJECTED", response.Code),
                            If(String.IsNullOrWhiteSpace(response.Message), "The open application rejected the close request.", response.Message))
                    End If
                    If Not response.CloseRequested Then
                        Throw New ProjectCloseControlException("CLOSE_NOT_ACCEPTED", "The open application did not accept the close request.")
                    End If

                    ' Once any session reports a save, SavePerformed stays True for the rest of
                    ' the loop.
                    result.SavePerformed = result.SavePerformed OrElse response.SavePerformed
                    result.CloseRequested = True
                    ' A session is counted as closed only after status stops showing it, not as
                    ' soon as it accepts the request.
                    WaitForSessionCloseAsync(result, target, request.TimeoutSeconds, operationContext.CancellationToken).GetAwaiter().GetResult()
                    result.ClosedSessions += 1
                Next

                result.FinalStatus = ProjectStatusService.GetStatus(result.ProjectPath)
                If Not result.FinalStatus.Success Then
                    Return Fail(result, "STATUS_FAILED", "The final project status could not be read.", result.FinalStatus.ErrorInfo?.Message)
                End If

                result.Success = True
                result.CompletedAtUtc = DateTime.UtcNow
                operationContext.Report("close.complete", 0L, 0L, "")
                Return result
            Catch ex As OperationCanceledException When operationContext.CancellationToken.IsCancellationRequested
                Throw
            Catch ex As OperationCanceledException
                Return Fail(result, "CLOSE_TIMEOUT", "Timed out while waiting for the project to close.")
            Catch ex As ProjectCloseControlException
                Return Fail(result, ex.Code, ex.Message)
            Catch ex As UnauthorizedAccessException
                Return Fail(result, "CONTROL_ACCESS_DENIED", "The current Windows account cannot access the project control channel.", ex.Message)
            Catch ex As IOException
                Return Fail(result, "CONTROL_CHANNEL_UNAVAILABLE", "The project control channel is unavailable.", ex.Message)
            Catch ex As Exception
                Return Fail(result, "CLOSE_FAILED", "The project could not be closed.", ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Readers are added before the writer. For example, scope "all" with two readers and a
        ''' held write lock with a known Owner gives three targets in that order.
        ''' </summary>
        Private Shared Function GetTargets(status As ProjectStatusResult, scope As String) As List(Of ProjectLockOwner)
            Dim targets As New List(Of ProjectLockOwner)

            If scope = "readers" OrElse scope = "all" Then
                If status.Readers IsNot Nothing Then targets.AddRange(status.Readers)
            End If

            ' For "readers" the writer is forced out with False. When WriteLockHeld is Nothing,
            ' HasValue fails the inner test, so no writer is added.
            Dim includeWriter As Boolean? = If(scope = "writer" OrElse scope = "all", status.WriteLockHeld, New Boolean?(False))
            If Not includeWriter.HasValue OrElse includeWriter.Value Then
                If status.Owner IsNot Nothing AndAlso includeWriter.HasValue Then targets.Add(status.Owner)
            End If

            Return targets
        End Function

        ''' <summary>
        ''' Requires a control pipe name. A blank HostName counts as local; any other host name must
        ''' match this machine, ignoring case.
        ''' </summary>
        Private Shared Sub ValidateTarget(owner As ProjectLockOwner)
            If owner Is Nothing OrElse String.IsNullOrWhiteSpace(owner.ControlPipeName) Then
                Throw New ProjectCloseControlException("CONTROL_CHANNEL_UNAVAILABLE", "The selected application session does not expose a project control channel.")
            End If

            If Not String.IsNullOrWhiteSpace(owner.HostName) AndAlso Not String.Equals(owner.HostName, Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
                Throw New ProjectCloseControlException("REMOTE_CONTROL_UNAVAILABLE", "The selected application session is running on another computer.")
            End If
        End Sub

        Private Shared Function IsReadOnlyOwner(owner As ProjectLockOwner) As Boolean
            Return owner IsNot Nothing AndAlso String.Equals(owner.OpenMode, "ReadOnly", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Readers count as active while their SessionId is still in the Readers list. A writer
        ''' counts as active while the write lock is held; if the lock now has a different session,
        ''' PROJECT_REOPENED is raised.
        ''' </summary>
        Private Shared Function IsSessionActive(status As ProjectStatusResult, owner As ProjectLockOwner) As Boolean
            If IsReadOnlyOwner(owner) Then
                Return status.Readers IsNot Nothing AndAlso status.Readers.Any(Function(reader) String.Equals(reader.SessionId, owner.SessionId, StringComparison.OrdinalIgnoreCase))
            End If

            ' Returns False only when WriteLockHeld is explicitly False. If it is Nothing, the
            ' comparison yields Nothing, the If branch is not taken, and the checks below decide.
            If status.WriteLockHeld <> True Then
                Return False
            End If

            ' If the current owner is unknown or the target has no SessionId, the session is
            ' assumed active, so polling goes on until it ends or the timeout fires.
            If status.Owner Is Nothing OrElse String.IsNullOrWhiteSpace(owner.SessionId) Then
                Return True
            End If

            If Not String.Equals(status.Owner.SessionId, owner.SessionId, StringComparison.OrdinalIgnoreCase) Then
                Throw New ProjectCloseControlException("PROJECT_REOPENED", "The requested writer closed, but another writer opened the project.")
            End If

            Return True
        End Function

        ''' <summary>
        ''' Mutates and returns the same result object, stamping the completion time and building
        ''' ErrorInfo from code, message and optional details.
        ''' </summary>
        Private Shared Function Fail(result As CloseProjectResult, code As String, message As String, Optional details As String = Nothing) As CloseProjectResult
            result.Success = False
            result.CompletedAtUtc = DateTime.UtcNow
            result.ErrorInfo = ProjectStatusService.CreateError(code, message, details)
            Return result
        End Function

        ''' <summary>
        ''' Carries a result code up to CloseProject, which copies Code and Message straight into
        ''' the failure.
        ''' </summary>
        Private NotInheritable Class ProjectCloseControlException
            Inherits Exception

            Public Sub New(code As String, message As String)
                MyBase.New(message)
                Me.Code = code
            End Sub

            Public ReadOnly Property Code As String
        End Class

        ''' <summary>
        ''' Polls every 250 ms until the target session is gone, so a 10-second timeout allows
        ''' roughly 40 polls. FinalStatus is updated on each poll, so a timeout leaves the last
        ''' observed status in the result.
        ''' </summary>
        Private Shared Async Function WaitForSessionCloseAsync(
                                                        result As CloseProjectResult,
                                                        owner As ProjectLockOwner,
                                                        timeoutSeconds As Integer,
                                                        externalCancellationToken As Threading.CancellationToken) As Task
            Using timeoutCts As Threading.CancellationTokenSource = Threading.CancellationTokenSource.CreateLinkedTokenSource(externalCancellationToken)
                timeoutCts.CancelAfter(TimeSpan.FromSeconds(timeoutSeconds))

                While True
                    timeoutCts.Token.ThrowIfCancellationRequested()

                    Dim status As ProjectStatusResult = ProjectStatusService.GetStatus(result.ProjectPath)
                    result.FinalStatus = status
                    If Not status.Success Then
                        Throw New ProjectCloseControlException("STATUS_FAILED", "The final project status could not be read.")
                    End If
                    If Not IsSessionActive(status, owner) Then
                        Exit While
                    End If

                    ' When the timeout fires, Delay throws OperationCanceledException, which
                    ' CloseProject maps to CLOSE_TIMEOUT unless the caller cancelled.
                    Await Task.Delay(250, timeoutCts.Token).ConfigureAwait(False)
                End While
            End Using
        End Function

        ''' <summary>
        ''' Frames a message as a four-byte length from BitConverter, in platform byte order,
        ''' followed by the UTF-8 payload. An empty payload is rejected because a zero length is
        ''' invalid on both sides.
        ''' </summary>
        Private Shared Async Function WriteMessageAsync(stream As Stream, message As String, cancellationToken As Threading.CancellationToken) As Task
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(If(message, ""))
            If bytes.Length <= 0 OrElse bytes.Length > MaximumMessageLength Then
                Throw New InvalidDataException("Project control request length is invalid.")
            End If

            Dim lengthBytes As Byte() = BitConverter.GetBytes(bytes.Length)
            ' The prefix and the payload are written as two calls, and the flush pushes both
            ' before the reply is awaited.
            Await stream.WriteAsync(lengthBytes, 0, lengthBytes.Length, cancellationToken).ConfigureAwait(False)
            Await stream.WriteAsync(bytes, 0, bytes.Length, cancellationToken).ConfigureAwait(False)
            Await stream.FlushAsync(cancellationToken).ConfigureAwait(False)
        End Function

        Private Shared Async Function ReadMessageAsync(stream As Stream, cancellationToken As Threading.CancellationToken) As Task(Of String)
            Dim lengthBytes As Byte() = Await ReadExactAsync(stream, 4, cancellationToken).ConfigureAwait(False)
            If lengthBytes Is Nothing Then
                Throw New EndOfStreamException("The project control channel closed before returning a response.")
            End If

            ' The same length bounds as on writing apply to replies, so a corrupt prefix such as
            ' zero, a negative number or more than 1 MiB is rejected before any buffer is
            ' allocated.
            Dim length As Integer = BitConverter.ToInt32(lengthBytes, 0)
            If length <= 0 OrElse length > MaximumMessageLength Then
                Throw New InvalidDataException("Project control response length is invalid.")
            End If

            Dim bytes As Byte() = Await ReadExactAsync(stream, length, cancellationToken).ConfigureAwait(False)
            If bytes Is Nothing Then
                Throw New EndOfStreamException("The project control response was incomplete.")
            End If

            Return Encoding.UTF8.GetString(bytes)
        End Function

        ''' <summary>
        ''' Loops because ReadAsync may return fewer bytes than asked for. On end of stream it
        ''' returns Nothing, discarding any partial data, and callers turn that into
        ''' EndOfStreamException.
        ''' </summary>
        Private Shared Async Function ReadExactAsync(stream As Stream, byteCount As Integer, cancellationToken As Threading.CancellationToken) As Task(Of Byte())
            Dim buffer(byteCount - 1) As Byte
            Dim offset As Integer = 0

            While offset < byteCount
                Dim read As Integer = Await stream.ReadAsync(buffer, offset, byteCount - offset, cancellationToken).ConfigureAwait(False)
                If read <= 0 Then
                    Return Nothing
                End If
                offset += read
            End While

            Return buffer
        End Function

        ''' <summary>
        ''' Sends a single close request to the owner's pipe on the local machine and reads one
        ''' reply. The connect, write and read all share one timeout source.
        ''' </summary>
        Private Shared Async Function CloseThroughControlChannelAsync(
            projectPath As String,
            owner As ProjectLockOwner,
            save As Boolean,
            timeoutSeconds As Integer,
            externalCancellationToken As Threading.CancellationToken) As Task(Of ProjectControlCloseResponse)

            Using timeoutCts As Threading.CancellationTokenSource = Threading.CancellationTokenSource.CreateLinkedTokenSource(externalCancellationToken)
                timeoutCts.CancelAfter(TimeSpan.FromSeconds(timeoutSeconds))

                Using pipe As New NamedPipeClientStream(".", owner.ControlPipeName, PipeDirection.InOut, PipeOptions.Asynchronous)
                    Await pipe.ConnectAsync(timeoutCts.Token).ConfigureAwait(False)
                    ' The anonymous type serializes with the member names as written, producing
                    ' method, projectPath and save keys.
                    Dim request As String = JsonSerializer.Serialize(New With {.method = "close-project", .projectPath = projectPath, .save = save})
                    Await WriteMessageAsync(pipe, request, timeoutCts.Token).ConfigureAwait(False)
                    Dim response As String = Await ReadMessageAsync(pipe, timeoutCts.Token).ConfigureAwait(False)
                    ' A JSON literal null deserializes to Nothing, which CloseProject reports as
                    ' INVALID_CONTROL_RESPONSE.
                    Return JsonSerializer.Deserialize(Of ProjectControlCloseResponse)(response, ControlJsonOptions)
                End Using
            End Using
        End Function

    End Class

End Namespace
