' Describes the outcome of a functional validation run as one report. The report holds build and
' environment details, file paths, excluded checks and an ordered list of step results. Each step
' carries a status, timings and a metrics map. The per-status counts are computed from Steps on
' every read and excluded from JSON, so a serialized report carries only the step list and readers
' must recount from it.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Text.Json.Serialization

Namespace Automation
Public NotInheritable Class FunctionalValidationStepResult

    Public Property Code As String = String.Empty

    Public Property Status As FunctionalValidationStepStatus = FunctionalValidationStepStatus.Pending

    Public Property Summary As String = String.Empty

    Public Property Details As String = String.Empty

    Public Property StartedAtUtc As Date

    ''' <summary>
    ''' Nullable, so a step that has not completed can have no completion time.
    ''' </summary>
    Public Property CompletedAtUtc As Date?

    Public Property DurationMilliseconds As Long

    ''' <summary>
    ''' Keys sort and match ignoring case, so "Time" and "time" address one entry and metrics
    ''' enumerate in key order.
    ''' </summary>
    Public Property Metrics As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

End Class

Public NotInheritable Class FunctionalValidationReport

    Public Property SchemaVersion As Integer = 1

    Public Property ValidationId As String = String.Empty

    Public Property [Success] As Boolean

    Public Property Cancelled As Boolean

    Public Property StartedAtUtc As Date

    Public Property CompletedAtUtc As Date?

    Public Property DurationMilliseconds As Long

    Public Property ApplicationVersion As String = String.Empty

    Public Property ProductEdition As String = String.Empty

    Public Property BuildId As String = String.Empty

    Public Property BuildCommit As String = String.Empty

    Public Property SourceModified As Boolean

    Public Property OperatingSystem As String = String.Empty

    Public Property Framework As String = String.Empty

    Public Property ProcessArchitecture As String = String.Empty

    Public Property OsArchitecture As String = String.Empty

    Public Property MachineName As String = String.Empty

    Public Property WindowsUser As String = String.Empty

    Public Property AssetDirectory As String = String.Empty

    Public Property WorkspacePath As String = String.Empty

    Public Property WorkspaceRetained As Boolean

    Public Property ReportHtmlPath As String = String.Empty

    Public Property ReportJsonPath As String = String.Empty

    Public Property ExcludedChecks As New List(Of String)

    Public Property Steps As New List(Of FunctionalValidationStepResult)

    ''' <summary>
    ''' Each count rescans Steps on every read. Pending steps fall in none of the four counts, so
    ''' the counts can add up to less than Steps.Count: for example, five steps with one still
    ''' Pending give four counted.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property PassedCount As Integer
        Get
            Return Enumerable.Count(Steps, Function(stepResult) _
                stepResult.Status = FunctionalValidationStepStatus.Passed)
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property WarningCount As Integer
        Get
            Return Enumerable.Count(Steps, Function(stepResult) _
                stepResult.Status = FunctionalValidationStepStatus.Warning)
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property FailedCount As Integer
        Get
            Return Enumerable.Count(Steps, Function(stepResult) _
                stepResult.Status = FunctionalValidationStepStatus.Failed)
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property SkippedCount As Integer
        Get
            Return Enumerable.Count(Steps, Function(stepResult) _
                stepResult.Status = FunctionalValidationStepStatus.Skipped)
        End Get
    End Property

End Class
End Namespace
