' Defines the option names, default values and allowed range for the two unsaved-work reminder
' delays. It also turns a raw option string into a delay in minutes, clamped to the range 1
' through 1440.
Imports System.Globalization

''' <summary>
''' Правила напоминания о проекте, который редактируется слишком долго без сохранения.
''' </summary>
Public NotInheritable Class UnsavedWorkReminderPolicy
    Public Const InitialDelayOptionName As String = "UnsavedWorkReminderInitialDelayMinutes"
    Public Const RepeatDelayOptionName As String = "UnsavedWorkReminderRepeatDelayMinutes"
    Public Const DefaultInitialDelayMinutes As Integer = 30
    Public Const DefaultRepeatDelayMinutes As Integer = 15
    Public Const MinimumDelayMinutes As Integer = 1
    Public Const MaximumDelayMinutes As Integer = 1440

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Trims the input and parses it with the invariant culture. "45" gives 45, "0" gives 1 and
    ''' "5000" gives 1440. Null or "abc" falls back to the default, which is clamped too, so a
    ''' default of -5 yields 1.
    ''' </summary>
    Public Shared Function NormalizeDelayMinutes(value As String, defaultValue As Integer) As Integer
        Dim normalizedDefault = Math.Min(Math.Max(defaultValue, MinimumDelayMinutes), MaximumDelayMinutes)
        Dim parsedValue As Integer
        If Integer.TryParse((If(value, String.Empty)).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, parsedValue) Then
            Return Math.Min(Math.Max(parsedValue, MinimumDelayMinutes), MaximumDelayMinutes)
        End If

        Return normalizedDefault
    End Function
End Class
