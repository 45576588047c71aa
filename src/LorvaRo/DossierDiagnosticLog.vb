Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading

''' <summary>
''' Normalizes opt-in diagnostic logging requests.
''' </summary>
Public Module DiagnosticLogPolicy

    ''' <summary>
    ''' Evaluates whether diagnostic logging is explicitly enabled.
    ''' </summary>
    ''' <param name="rawValue">The raw configuration value.</param>
    ''' <returns>True when diagnostic logging should be active.</returns>
    Public Function IsEnabled(rawValue As String) As Boolean
        ' Nothing counts as empty, so a missing variable leaves logging off. Trimming and
        ' lower-casing make " TRUE " match.
        Dim normalizedValue As String = If(rawValue, String.Empty).Trim().ToLowerInvariant()

        ' Only these four words turn logging on. Any other text, such as "2" or "enabled", leaves
        ' it off.
        Return normalizedValue = "1" OrElse
            normalizedValue = "true" OrElse
            normalizedValue = "on" OrElse
            normalizedValue = "yes"
    End Function

End Module

''' <summary>
''' Tracks one high-level operation so long-running steps can be found in the log.
''' </summary>
Public NotInheritable Class DossierDiagnosticScope
    Implements IDisposable

#Region "Private fields"
    Private ReadOnly operation As String

    Private ReadOnly projectPath As String

    Private ReadOnly operationStopwatch As Stopwatch

    ''' <summary>
    ''' Holds the ticks at the last Step or Fail. It starts at zero, so the first step is measured
    ''' from construction.
    ''' </summary>
    Private lastStepTicks As Long

    ''' <summary>
    ''' Only Complete sets this. Fail leaves it false, so disposing after a failure still writes a
    ''' "complete" event with details "Disposed".
    ''' </summary>
    Private completed As Boolean

    Private disposedValue As Boolean
#End Region

    ''' <summary>
    ''' Initializes a diagnostic operation scope and writes the start event.
    ''' </summary>
    ''' <param name="operation">The operation label.</param>
    ''' <param name="projectPath">The project path being handled.</param>
    ''' <param name="details">Optional supplemental context.</param>
    Friend Sub New(operation As String, projectPath As String, details As String)
        ' Nothing becomes empty, so log fields never hold null.
        Me.operation = If(operation, "")
        Me.projectPath = If(projectPath, "")

        ' Timing starts before the start event is written, so the cost of that write counts toward
        ' the first step.
        operationStopwatch = Stopwatch.StartNew()
        lastStepTicks = 0
        DossierDiagnosticLog.WriteEvent("start", Me.operation, "start", Me.projectPath, 0D, 0D, details)
    End Sub

#Region "Public methods"
    ''' <summary>
    ''' Writes a step-duration event for the current operation.
    ''' </summary>
    ''' <param name="phase">The phase or sub-operation name.</param>
    ''' <param name="details">Optional supplemental context.</param>
    Public Sub [Step](phase As String, Optional details As String = "")
        ' A disposed scope writes nothing further.
        If disposedValue Then
            Return
        End If

        Dim currentTicks As Long = operationStopwatch.ElapsedTicks
        Dim elapsedMs As Decimal = DossierDiagnosticLog.StopwatchTicksToMilliseconds(currentTicks)
        Dim stepMs As Decimal = DossierDiagnosticLog.StopwatchTicksToMilliseconds(currentTicks - lastStepTicks)
        ' Moving the mark here makes each StepMs the gap since the previous Step or Fail, not
        ' since the start.
        lastStepTicks = currentTicks

        DossierDiagnosticLog.WriteEvent("step", operation, phase, projectPath, elapsedMs, stepMs, details)
    End Sub

    ''' <summary>
    ''' Writes the successful completion event.
    ''' </summary>
    ''' <param name="details">Optional supplemental context.</param>
    Public Sub Complete(Optional details As String = "")
        ' Repeated calls, including the one from Dispose, write only one completion event.
        If disposedValue OrElse completed Then
            Return
        End If

        ' Stopping first keeps the log write out of the total. A Step or Fail after this reports
        ' the frozen total.
        operationStopwatch.Stop()
        completed = True

        Dim elapsedMs As Decimal = DossierDiagnosticLog.StopwatchTicksToMilliseconds(operationStopwatch.ElapsedTicks)
        DossierDiagnosticLog.WriteEvent("complete", operation, "complete", projectPath, elapsedMs, 0D, details)
    End Sub

    ''' <summary>
    ''' Writes a failure event for the operation scope.
    ''' </summary>
    ''' <param name="ex">The exception causing the failure.</param>
    ''' <param name="phase">The failing phase.</param>
    ''' <param name="details">Optional supplemental context.</param>
    Public Sub Fail(ex As Exception, Optional phase As String = "exception", Optional details As String = "")
        If disposedValue Then
            Return
        End If

        Dim currentTicks As Long = operationStopwatch.ElapsedTicks
        Dim elapsedMs As Decimal = DossierDiagnosticLog.StopwatchTicksToMilliseconds(currentTicks)
        Dim stepMs As Decimal = DossierDiagnosticLog.StopwatchTicksToMilliseconds(currentTicks - lastStepTicks)
        lastStepTicks = currentTicks

        Dim failureDetails As String = ""
        If ex IsNot Nothing Then
            failureDetails = ex.GetType().FullName & ": " & ex.Message
        End If
        If Not String.IsNullOrWhiteSpace(details) Then
            ' The caller's context comes first. For example, details "saving" with an IOException
            ' gives "saving; System.IO.IOException: " followed by the message.
            failureDetails = If(String.IsNullOrWhiteSpace(failureDetails), details, details & "; " & failureDetails)
        End If

        DossierDiagnosticLog.WriteEvent("fail", operation, phase, projectPath, elapsedMs, stepMs, failureDetails)
    End Sub

    ''' <summary>
    ''' Completes the operation when the scope is disposed without explicit completion.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If disposedValue Then
            Return
        End If

        ' Complete must run before disposedValue is set, because Complete returns early on a
        ' disposed scope.
        If Not completed Then
            Complete("Disposed")
        End If

        disposedValue = True
    End Sub
#End Region

End Class

''' <summary>
''' Writes diagnostic timing lines to the user application data folder only when opted in.
''' </summary>
Public Module DossierDiagnosticLog

#Region "Private fields"
    ''' <summary>
    ''' One lock guards creating the file name and every append, so the header and lines from
    ''' different threads do not interleave.
    ''' </summary>
    Private ReadOnly SyncRoot As New Object()

    ''' <summary>
    ''' There is one id per process. Its first eight characters also go into the file name.
    ''' </summary>
    Private ReadOnly SessionId As String = Guid.NewGuid().ToString("N")

    Private logFilePathValue As String = ""

    Private enabledInitialized As Boolean = False

    Private enabledValue As Boolean = False

    Private headerWritten As Boolean = False
#End Region

    ''' <summary>
    ''' Gets the current diagnostic log path, or an empty value when logging is disabled.
    ''' </summary>
    Public ReadOnly Property LogFilePath As String
        Get
            ' Returns empty instead of a path when logging is off, so callers only see a path when
            ' a file is being written.
            If Not IsEnabled() Then
                Return ""
            End If

            Return GetLogFilePath()
        End Get
    End Property

    ''' <summary>
    ''' Starts a timed operation scope.
    ''' </summary>
    ''' <param name="operation">The operation label.</param>
    ''' <param name="projectFolder">The project path being handled.</param>
    ''' <param name="details">Optional supplemental context.</param>
    ''' <returns>A disposable operation scope.</returns>
    Public Function BeginOperation(operation As String, Optional projectFolder As String = "", Optional details As String = "") As DossierDiagnosticScope
        Return New DossierDiagnosticScope(operation, projectFolder, details)
    End Function

    ''' <summary>
    ''' Writes a step event.
    ''' </summary>
    ''' <param name="operation">The operation label.</param>
    ''' <param name="phase">The phase name.</param>
    ''' <param name="projectFolder">The project path being handled.</param>
    ''' <param name="details">Optional supplemental context.</param>
    Public Sub [Step](operation As String, phase As String, Optional projectFolder As String = "", Optional details As String = "")
        ' There is no scope stopwatch here, so both durations are written as zero.
        WriteEvent("step", operation, phase, projectFolder, 0D, 0D, details)
    End Sub

    ''' <summary>
    ''' Formats a path detail.
    ''' </summary>
    ''' <param name="label">The detail label.</param>
    ''' <param name="value">The path value.</param>
    ''' <returns>The formatted detail text.</returns>
    Public Function PathDetail(label As String, value As String) As String
        Return label & "=" & value
    End Function

    ''' <summary>
    ''' Formats a count detail.
    ''' </summary>
    ''' <param name="label">The detail label.</param>
    ''' <param name="value">The count value.</param>
    ''' <returns>The formatted detail text.</returns>
    Public Function CountDetail(label As String, value As Integer) As String
        Return label & "=" & value.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Shortens a detail value for a single-line log entry.
    ''' </summary>
    ''' <param name="value">The source text.</param>
    ''' <param name="maxLength">The maximum output length.</param>
    ''' <returns>The shortened text.</returns>
    Public Function ShortText(value As String, Optional maxLength As Integer = 240) As String
        ' Null and empty input both give an empty string.
        If String.IsNullOrEmpty(value) Then
            Return ""
        End If

        Dim cleanValue As String = value.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        If cleanValue.Length <= maxLength Then
            Return cleanValue
        End If

        ' The result can be up to maxLength plus three characters because of the ellipsis. For
        ' example, 300 characters with the default limit gives 243.
        Return cleanValue.Substring(0, maxLength) & "..."
    End Function

    ''' <summary>
    ''' Converts high-resolution stopwatch ticks to milliseconds.
    ''' </summary>
    ''' <param name="ticks">The elapsed stopwatch ticks.</param>
    ''' <returns>The elapsed duration in milliseconds.</returns>
    Friend Function StopwatchTicksToMilliseconds(ticks As Long) As Decimal
        ' Zero or negative tick counts give 0 instead of a negative duration.
        If ticks <= 0 OrElse Stopwatch.Frequency <= 0 Then
            Return 0D
        End If

        ' Decimal avoids floating-point rounding. At 10,000,000 ticks per second, 25,000 ticks
        ' gives 2.5 ms.
        Return CDec(ticks) * 1000D / CDec(Stopwatch.Frequency)
    End Function

    ''' <summary>
    ''' Writes one diagnostic event when logging is enabled.
    ''' </summary>
    ''' <param name="eventName">The event name.</param>
    ''' <param name="operation">The operation label.</param>
    ''' <param name="phase">The phase name.</param>
    ''' <param name="projectFolder">The project path.</param>
    ''' <param name="elapsedMs">The elapsed time from operation start.</param>
    ''' <param name="stepMs">The elapsed time since the previous step.</param>
    ''' <param name="details">Additional context.</param>
    Friend Sub WriteEvent(eventName As String, operation As String, phase As String, projectFolder As String, elapsedMs As Decimal, stepMs As Decimal, details As String)
        If Not IsEnabled() Then
            Return
        End If

        Try
            Dim logPath As String = GetLogFilePath()
            ' The line and its timestamp are built outside the lock, so lines from concurrent
            ' threads can land slightly out of timestamp order.
            Dim line As String = BuildLine(eventName, operation, phase, projectFolder, elapsedMs, stepMs, details)
            SyncLock SyncRoot
                EnsureLogHeader(logPath)
                File.AppendAllText(logPath, line & Environment.NewLine, New UTF8Encoding(False))
            End SyncLock
        Catch ex As Exception
            ' Any failure here, including path or header errors, turns logging off for the rest of
            ' the process. After that, events are skipped instead of retried.
            enabledValue = False
        End Try
    End Sub

    ''' <summary>
    ''' Evaluates and caches whether diagnostic logging is enabled.
    ''' </summary>
    Private Function IsEnabled() As Boolean
        ' The environment variable is read once. Changing it later in the process has no effect.
        If enabledInitialized Then
            Return enabledValue
        End If

        enabledValue = DiagnosticLogPolicy.IsEnabled(Environment.GetEnvironmentVariable("ARSDC_DIAGNOSTIC_LOG"))
        enabledInitialized = True
        Return enabledValue
    End Function

    ''' <summary>
    ''' Ensures the diagnostic log is stored in the user roaming application data root.
    ''' </summary>
    ''' <returns>The diagnostic log file path.</returns>
    Private Function GetLogFilePath() As String
        If Not IsEnabled() Then
            Return ""
        End If

        ' This check runs without the lock for speed. It is repeated inside the lock so only one
        ' thread builds the name.
        If Not String.IsNullOrWhiteSpace(logFilePathValue) Then
            Return logFilePathValue
        End If

        SyncLock SyncRoot
            If Not String.IsNullOrWhiteSpace(logFilePathValue) Then
                Return logFilePathValue
            End If

            Dim logDirectoryPath As String = Path.Combine(ApplicationDataPaths.GetRoamingRoot(), "Logs")
            Directory.CreateDirectory(logDirectoryPath)

            Dim createdStamp As String = DateTime.Now.ToString("yyyyMMdd-HHmmss", CultureInfo.InvariantCulture)
            ' The name uses local time to the second plus eight characters of the session id, so
            ' two processes started in the same second get separate files.
            logFilePathValue = Path.Combine(logDirectoryPath, "dossier-diagnostic-" & createdStamp & "-" & SessionId.Substring(0, 8) & ".log")
        End SyncLock

        Return logFilePathValue
    End Function

    ''' <summary>
    ''' Writes the log-file header once per file.
    ''' </summary>
    ''' <param name="logPath">The log file path.</param>
    Private Sub EnsureLogHeader(logPath As String)
        ' The header is written again if the file has been deleted since, so every file starts
        ' with its column names.
        If headerWritten AndAlso File.Exists(logPath) Then
            Return
        End If

        Dim headerBuilder As New StringBuilder()
        headerBuilder.AppendLine("# DORTADOR Dossier Composer diagnostic timing log")
        headerBuilder.AppendLine("# CreatedLocal=" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff zzz", CultureInfo.InvariantCulture))
        headerBuilder.AppendLine("# SessionId=" & SessionId)
        headerBuilder.AppendLine("# MachineName=" & Environment.MachineName)
        headerBuilder.AppendLine("# UserName=" & Environment.UserName)
        headerBuilder.AppendLine("# ProcessId=" & Environment.ProcessId.ToString(CultureInfo.InvariantCulture))
        ' GetEntryAssembly can return Nothing, for example under unmanaged hosts. The executing
        ' assembly is used then.
        Dim appAssembly As Assembly = Assembly.GetEntryAssembly()
        If appAssembly Is Nothing Then
            appAssembly = Assembly.GetExecutingAssembly()
        End If
        headerBuilder.AppendLine("# AppVersion=" & appAssembly.GetName().Version.ToString())
        ' This column order must match the field order in BuildLine.
        headerBuilder.AppendLine("TimestampLocal" & vbTab & "Event" & vbTab & "Operation" & vbTab & "Phase" & vbTab & "ElapsedMs" & vbTab & "StepMs" & vbTab & "ThreadId" & vbTab & "ProjectPath" & vbTab & "Details")
        File.AppendAllText(logPath, headerBuilder.ToString(), New UTF8Encoding(False))
        headerWritten = True
    End Sub

    ''' <summary>
    ''' Builds one tab-separated diagnostic log line.
    ''' </summary>
    ''' <returns>The log line.</returns>
    Private Function BuildLine(eventName As String, operation As String, phase As String, projectFolder As String, elapsedMs As Decimal, stepMs As Decimal, details As String) As String
        ' "0.###" writes at most three decimals with a dot: 12.34567 becomes "12.346" and 2.5
        ' stays "2.5".
        Dim fields() As String = {
            DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff zzz", CultureInfo.InvariantCulture),
            CleanField(eventName),
            CleanField(operation),
            CleanField(phase),
            elapsedMs.ToString("0.###", CultureInfo.InvariantCulture),
            stepMs.ToString("0.###", CultureInfo.InvariantCulture),
            Thread.CurrentThread.ManagedThreadId.ToString(CultureInfo.InvariantCulture),
            CleanField(projectFolder),
            CleanField(details)
        }

        Return String.Join(vbTab, fields)
    End Function

    ''' <summary>
    ''' Removes tab and newline characters before writing a field.
    ''' </summary>
    ''' <param name="value">The field value.</param>
    ''' <returns>The sanitized field value.</returns>
    Private Function CleanField(value As String) As String
        If value Is Nothing Then
            Return ""
        End If

        ' Tabs and line breaks would split one event across columns or lines, so they become
        ' spaces.
        Return value.Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
    End Function

End Module
