' STAND-IN for the desktop window, which is not in the repository. It holds one project open the
' way the desktop does, so that status, close and EacdossierMcpBridge have a window to talk to:
'
'     DesktopWindow <project-folder> [--readonly]
'
' - opens the project for writing (the write-session lease in TRANS and the owner record naming
'   its control pipe and this machine) or, with --readonly, as a read session
'   (ProjectReadSessionProtocol);
' - answers close-project on its control pipe with the framing ProjectCloseService uses, saves
'   through the project's own save path when asked, releases its locks and exits;
' - registers itself in <data root>/mcp-hosts and answers tools/list and tools/call on its MCP pipe
'   by handing them to the project's own DossierToolDispatcher.
' It prints one JSON line once the project is open. Ctrl+C (or SIGTERM) closes it without saving.
Option Strict On
Option Explicit On

Imports System.Text.Json
Imports System.Runtime.InteropServices
Imports System.Threading

Module Program

    Function Main(args As String()) As Integer
        Dim readOnlyMode = args.Contains("--readonly")
        Dim folders = args.Where(Function(argument) argument <> "--readonly").ToArray()
        If folders.Length <> 1 OrElse folders(0).StartsWith("--", StringComparison.Ordinal) Then
            Console.Error.WriteLine("Usage: DesktopWindow <project-folder> [--readonly]")
            Return 2
        End If

        Dim window As DesktopProjectWindow
        Try
            window = DesktopProjectWindow.Open(folders(0), readOnlyMode)
        Catch ex As DesktopWindowException
            Console.Error.WriteLine(JsonSerializer.Serialize(New With {.code = ex.Code, .message = ex.Message}))
            Return ex.ExitCode
        End Try

        Using window
            Using closing As New CancellationTokenSource(), host As New McpPipeHost(window.ProjectPath)
                Dim closeWithoutSaving As Action(Of PosixSignalContext) = Sub(signal)
                                                                               signal.Cancel = True
                                                                               closing.Cancel()
                                                                           End Sub
                Using interrupt = PosixSignalRegistration.Create(PosixSignal.SIGINT, closeWithoutSaving),
                      terminate = PosixSignalRegistration.Create(PosixSignal.SIGTERM, closeWithoutSaving)
                    ' Both pipe servers exist once these return; each loop ends when closing is cancelled.
                    Dim control = ControlChannel.ServeAsync(window, closing)
                    Dim tools = host.ServeAsync(closing.Token)
                    Console.WriteLine(JsonSerializer.Serialize(New With {
                        .state = If(readOnlyMode, "open-readonly", "open-write"),
                        .projectPath = window.ProjectPath,
                        .sessionId = window.SessionId,
                        .controlPipeName = window.ControlPipeName,
                        .mcpPipeName = host.PipeName
                    }))
                    Task.WhenAll(control, tools).Wait()
                End Using
            End Using
        End Using
        Return 0
    End Function

End Module
