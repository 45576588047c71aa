' Runs each automation operation at most once per request ID and replays its recorded outcome. It
' also defines the JSON contract types that automation replies use. AutomationRequestLedger keys
' calls by request ID and checks a parameter fingerprint. Under one lock it stores either the
' serialized result or the exception. AutomationContract supplies the serializer settings, and the
' remaining classes are plain reply payloads.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Text.Json
Imports System.Text.Json.Serialization


Namespace Automation
Public NotInheritable Class AutomationRequestLedger

    ''' <summary>
    ''' Per-request record. Result stays a default JsonElement until both the operation and its
    ''' serialization succeed.
    ''' </summary>
    Private NotInheritable Class Entry

        Public Property Fingerprint As String

        Public Property InProgress As Boolean

        Public Property Result As JsonElement

        Public Property Failure As Exception

    End Class

    Private ReadOnly _syncRoot As New Object

    ''' <summary>
    ''' Request IDs match exactly and case-sensitively. Entries are added but never removed here, so
    ''' the count only grows.
    ''' </summary>
    Private ReadOnly _entries As New Dictionary(Of String, Entry)(StringComparer.Ordinal)

    Private ReadOnly _capacity As Integer

    ''' <summary>
    ''' Capacity caps how many distinct request IDs this instance ever accepts. Zero or a negative
    ''' value throws.
    ''' </summary>
    Public Sub New(Optional capacity As Integer = 1000)

        If capacity < 1 Then
            Throw New ArgumentOutOfRangeException(NameOf(capacity))
        End If

        _capacity = capacity
    End Sub

    ''' <summary>
    ''' Returns a boxed JsonElement copy of the result. For a known ID the checks run in order:
    ''' fingerprint conflict, still in progress, recorded failure, then replay.
    ''' </summary>
    Public Function Execute(
            requestId As String,
            operationFingerprint As String,
            operation As Func(Of Object)
        ) As Object

        If String.IsNullOrWhiteSpace(requestId) OrElse requestId.Length > 200 Then
            Throw New ArgumentException("A request ID of 1 to 200 characters is required.", NameOf(requestId))
        End If

        If String.IsNullOrWhiteSpace(operationFingerprint) Then
            Throw New ArgumentException("An operation fingerprint is required.", NameOf(operationFingerprint))
        End If

        If operation Is Nothing Then
            Throw New ArgumentNullException(NameOf(operation))
        End If

        ' The operation runs while this lock is held, so executions for all request IDs are
        ' serialized. A second thread with the same ID waits, then gets the replay.
        SyncLock _syncRoot
            Dim ledgerEntry As Entry = Nothing

            If _entries.TryGetValue(requestId, ledgerEntry) Then
                If Not String.Equals(ledgerEntry.Fingerprint, operationFingerprint, StringComparison.Ordinal) Then
                    Throw New InvalidOperationException("REQUEST_ID_CONFLICT: this request ID was used for different parameters.")
                End If

                ' Reachable only when the operation calls Execute again on the same thread with
                ' the same ID and fingerprint, because the lock is re-entrant for its owner.
                If ledgerEntry.InProgress Then
                    Throw New InvalidOperationException("REQUEST_IN_PROGRESS: this request is already executing.")
                End If

                ' A failed ID is never re-run, and the original exception is attached as the inner
                ' exception.
                If ledgerEntry.Failure IsNot Nothing Then
                    Throw New InvalidOperationException(
                        "REQUEST_FAILED: the previous execution failed; inspect project state before issuing a new request ID.",
                        ledgerEntry.Failure)
                End If

                Return ledgerEntry.Result.Clone()
            End If

            ' Failed and completed entries both count. With the default of 1000, the 1001st new ID
            ' throws, while repeats of earlier IDs still replay.
            If _entries.Count >= _capacity Then
                Throw New InvalidOperationException("REQUEST_HISTORY_FULL: reconnect before starting another operation.")
            End If

            ledgerEntry = New Entry() With {
                .Fingerprint = operationFingerprint,
                .InProgress = True
            }

            ' Registering before running is what lets the in-progress and failure branches see
            ' this entry.
            _entries.Add(requestId, ledgerEntry)

            Try
                Dim result As Object = operation()
                ' If serialization throws after the operation has succeeded, the catch still
                ' records a failure, so this ID is not run again.
                Dim element As JsonElement = JsonSerializer.SerializeToElement(result)
                ledgerEntry.Result = element

                Return element.Clone()

            Catch ex As Exception
                ledgerEntry.Failure = ex

                Throw

            Finally
                ' Cleared on every path, so a later call reaches the failure or replay branch.
                ledgerEntry.InProgress = False
            End Try

        End SyncLock

    End Function

End Class

Public NotInheritable Class AutomationContract

    Public Const CurrentVersion As String = "1"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a new instance on each call. Null properties are omitted, so Details and unset lists
    ''' drop out of the output, and reads accept any name casing.
    ''' </summary>
    Public Shared Function CreateJsonSerializerOptions() As JsonSerializerOptions
        Return New JsonSerializerOptions() With {
            .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull,
            .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
            .PropertyNameCaseInsensitive = True,
            .WriteIndented = False
        }

    End Function

End Class

Public NotInheritable Class AutomationError

    Public Property Code As String = String.Empty

    Public Property Message As String = String.Empty

    Public Property Details As String = Nothing

End Class

Public NotInheritable Class EnvironmentCapabilityInfo

    Public Property Name As String = String.Empty

    Public Property Available As Boolean

    Public Property Required As Boolean

    Public Property Details As String = String.Empty

End Class

Public NotInheritable Class EnvironmentCapabilitiesResult

    Public Property Success As Boolean

    Public Property Command As String = "capabilities"

    Public Property ApiVersion As String = String.Empty

    Public Property ApplicationVersion As String = String.Empty

    Public Property OperatingSystem As String = String.Empty

    Public Property Framework As String = String.Empty

    Public Property ProcessArchitecture As String = String.Empty

    Public Property OsArchitecture As String = String.Empty

    Public Property Is64BitProcess As Boolean

    Public Property Is64BitOperatingSystem As Boolean

    Public Property LongPathsEnabled As Boolean

    Public Property Headless As Boolean

    Public Property SupportedCommands As List(Of String) = Nothing

    Public Property Features As List(Of EnvironmentCapabilityInfo) = Nothing

    ''' <summary>
    ''' Written as "error" regardless of the camelCase policy.
    ''' </summary>
    <JsonPropertyName("error")>
    Public Property ErrorInfo As AutomationError = Nothing

End Class

End Namespace
