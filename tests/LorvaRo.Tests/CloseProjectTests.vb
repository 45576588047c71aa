' Drives the status and close commands against a separate DesktopWindow process that holds a
' project open. The tests check what status reports about the open session and that close makes
' the window exit. Each test creates a project and starts the window with both data-root
' environment variables set to a per-instance temp folder. It waits for the window's ready line,
' then calls Program.Main in-process with the console redirected. In Finally it kills the window
' if it is still running. A third test checks that invalid close arguments are refused with exit
' code 2.
Imports System.IO
Imports System.Text.Json

''' <summary>
''' status and close against the stand-in desktop window (stubs/DesktopWindow), started as a process.
''' </summary>
Public Class CloseProjectTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own data root, and Dispose
    ''' deletes it afterwards.
    ''' </summary>
    Private ReadOnly _dataRoot As String = TestProjects.NewTempFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        TestProjects.DeleteFolder(_dataRoot)
    End Sub

    <Fact>
    Public Sub CloseSavesThroughTheWriterWindowWhichExits()
        Dim projectPath = TestProjects.CreateProject()
        ' Using disposes the Process object but does not end the program. StopWindow in Finally is
        ' what kills it when an assertion fails.
        Using window = StartWindow(projectPath)
            Try
                ' Status names the writer: the host name, the window's process id, and a control
                ' pipe name with a fixed prefix.
                Dim status = Run(0, "status", "--path", projectPath)
                Assert.Equal("open-write", status.GetProperty("state").GetString())
                Dim owner = status.GetProperty("owner")
                Assert.Equal(Environment.MachineName, owner.GetProperty("hostName").GetString())
                Assert.Equal(window.Id, owner.GetProperty("processId").GetInt32())
                Assert.StartsWith("lorvaro-control-", owner.GetProperty("controlPipeName").GetString())

                ' With --save and a 30-second timeout, close reports that a save happened and that
                ' exactly one session was closed.
                Dim closed = Run(0, "close", "--path", projectPath, "--save", "--timeout", "30")
                Assert.True(closed.GetProperty("savePerformed").GetBoolean())
                Assert.Equal(1, closed.GetProperty("closedSessions").GetInt32())
                ' The window exits on its own with code 0 after the close. WaitForExit returns
                ' False if it is still running after 30 seconds.
                Assert.True(window.WaitForExit(30000))
                Assert.Equal(0, window.ExitCode)
                Assert.Equal("closed", Run(0, "status", "--path", projectPath).GetProperty("state").GetString())

                ' Closing a project that is already closed still exits with 0 and sets
                ' alreadyClosed, here with --discard.
                Assert.True(Run(0, "close", "--path", projectPath, "--discard").GetProperty("alreadyClosed").GetBoolean())
            Finally
                StopWindow(window)
                TestProjects.DeleteFolder(Path.GetDirectoryName(projectPath))
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ReadersScopeClosesAReadOnlyWindow()
        Dim projectPath = TestProjects.CreateProject()
        ' With --readonly the window opens the project as a reader, so status reports
        ' open-readonly and lists the session under readers.
        Using window = StartWindow(projectPath, "--readonly")
            Try
                Dim status = Run(0, "status", "--path", projectPath)
                Assert.Equal("open-readonly", status.GetProperty("state").GetString())
                Assert.Equal("ReadOnly", status.GetProperty("readers")(0).GetProperty("openMode").GetString())

                ' With --scope readers the reader session is closed, and savePerformed is false
                ' even though --save was passed.
                Dim closed = Run(0, "close", "--path", projectPath, "--save", "--scope", "readers", "--timeout", "30")
                Assert.False(closed.GetProperty("savePerformed").GetBoolean())
                Assert.True(window.WaitForExit(30000))
                Assert.Equal("closed", Run(0, "status", "--path", projectPath).GetProperty("state").GetString())
            Finally
                StopWindow(window)
                TestProjects.DeleteFolder(Path.GetDirectoryName(projectPath))
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CloseArgumentsAreCheckedBeforeAnyWindowIsAsked()
        Dim folder = TestProjects.NewTempFolder()
        Try
            ' The folder holds no project, so these codes come from argument checks alone: no
            ' close mode gives CLOSE_MODE_REQUIRED, and a zero timeout gives INVALID_TIMEOUT.
            Assert.Equal("CLOSE_MODE_REQUIRED", Run(2, "close", "--path", folder).GetProperty("error").GetProperty("code").GetString())
            Assert.Equal("INVALID_TIMEOUT", Run(2, "close", "--path", folder, "--save", "--timeout", "0").GetProperty("error").GetProperty("code").GetString())
        Finally
            TestProjects.DeleteFolder(folder)
        End Try
    End Sub

    ''' <summary>Runs Program.Main, checks its exit code and returns the JSON it printed (stdout or stderr).</summary>
    Private Shared Function Run(expectedExitCode As Integer, ParamArray args As String()) As JsonElement
        ' Both streams are captured and restored in Finally, so a throw from Main cannot leave the
        ' console redirected for later tests.
        Dim output As New StringWriter()
        Dim errors As New StringWriter()
        Dim originalOutput = Console.Out
        Dim originalError = Console.Error
        Console.SetOut(output)
        Console.SetError(errors)
        Dim exitCode As Integer
        Try
            exitCode = Program.Main(args)
        Finally
            Console.SetOut(originalOutput)
            Console.SetError(originalError)
        End Try
        ' The failure message includes both streams, so a wrong exit code shows what the program
        ' printed.
        Assert.True(expectedExitCode = exitCode, "exit code " & exitCode & ": " & output.ToString() & errors.ToString())
        ' The JSON may be on either stream, so the two are joined and parsed as one document; this
        ' works only when the other stream is empty. Clone gives an element that does not depend
        ' on the parsed JsonDocument.
        Return JsonDocument.Parse(output.ToString() & errors.ToString()).RootElement.Clone()
    End Function

    ''' <summary>Starts the stand-in window and waits for the line it prints once the project is open.</summary>
    Private Function StartWindow(projectPath As String, ParamArray extra As String()) As Process
        ' The file name of the executable gets the .exe suffix only on Windows. Output and error
        ' are redirected so the ready line and any failure text can be read.
        Dim start As New ProcessStartInfo(Path.Combine(AppContext.BaseDirectory, If(OperatingSystem.IsWindows(), "DesktopWindow.exe", "DesktopWindow"))) With {
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .UseShellExecute = False
        }
        start.ArgumentList.Add(projectPath)
        For Each argument In extra
            start.ArgumentList.Add(argument)
        Next
        ' Both data-root variables point at this test's temp folder, which Dispose deletes.
        start.Environment("WELROMEX_ROAMING_DATA_ROOT") = _dataRoot
        start.Environment("ARSDC_LOCAL_DATA_ROOT") = _dataRoot
        Dim window = Process.Start(start)
        ' The window prints one line once the project is open. A timeout after 60 seconds or a
        ' null line means its output closed first; either case kills the window and puts its error
        ' output into the exception.
        Dim ready = window.StandardOutput.ReadLineAsync()
        If Not ready.Wait(TimeSpan.FromSeconds(60)) OrElse ready.Result Is Nothing Then
            StopWindow(window)
            Throw New InvalidOperationException("The stand-in window did not open the project: " & window.StandardError.ReadToEnd())
        End If
        Return window
    End Function

    Private Shared Sub StopWindow(window As Process)
        ' Kill(True) ends the whole process tree. It is skipped when the window has already
        ' exited, as it does after a successful close.
        If Not window.HasExited Then
            window.Kill(True)
            window.WaitForExit(10000)
        End If
    End Sub
End Class
