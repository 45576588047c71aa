' Tracks, for one project key at a time, when unsaved changes began, when the next reminder is due
' and whether a reminder is showing. Each Evaluate call decides whether to show it, hide it or
' leave it as it is. MarkDirty starts the timer on the first change, Snooze moves the next
' reminder later by the repeat delay, and MarkSaved, Reset or a new project key clear the timer.
' All times are converted to UTC before they are stored or compared.
Imports System.Globalization

''' <summary>
''' Хранит таймер напоминания только в памяти текущей сессии.
''' </summary>
Public NotInheritable Class UnsavedWorkReminderState
    Private _projectKey As String = String.Empty
    ''' <summary>
    ''' Start of the current unsaved period. Nothing means no timer is running, and in that case
    ''' Evaluate never shows a reminder and Snooze does nothing.
    ''' </summary>
    Private _dirtySinceUtc As DateTime?
    ''' <summary>
    ''' Only Snooze sets this value. When it is present, Evaluate uses it instead of the deadline
    ''' from the initial delay.
    ''' </summary>
    Private _nextReminderUtc As DateTime?
    Private _isReminderVisible As Boolean

    Public ReadOnly Property ProjectKey As String
        Get
            Return _projectKey
        End Get
    End Property

    Public ReadOnly Property DirtySinceUtc As DateTime?
        Get
            Return _dirtySinceUtc
        End Get
    End Property

    Public ReadOnly Property NextReminderUtc As DateTime?
        Get
            Return _nextReminderUtc
        End Get
    End Property

    Public ReadOnly Property IsReminderVisible As Boolean
        Get
            Return _isReminderVisible
        End Get
    End Property

    Public Sub Reset()
        _projectKey = String.Empty
        ClearDirtyState()
    End Sub

    ''' <summary>
    ''' A blank key or a clean project leaves the timer stopped, while a dirty project starts it at
    ''' nowUtc.
    ''' </summary>
    Public Sub ResetForProject(projectKey As String, projectIsDirty As Boolean, nowUtc As DateTime)
        _projectKey = NormalizeProjectKey(projectKey)
        ClearDirtyState()
        If _projectKey.Length > 0 AndAlso projectIsDirty Then
            _dirtySinceUtc = NormalizeUtc(nowUtc)
        End If
    End Sub

    Public Function Evaluate(projectKey As String,
                             projectIsOpen As Boolean,
                             projectIsSaved As Boolean,
                             projectCanWrite As Boolean,
                             operationIsBusy As Boolean,
                             nowUtc As DateTime,
                             initialDelayMinutes As Integer) As UnsavedWorkReminderAction
        Dim normalizedKey = NormalizeProjectKey(projectKey)
        Dim normalizedNow = NormalizeUtc(nowUtc)

        ' A closed or read-only project, or a blank key, stops tracking but still stores the key.
        ' A later writable call with the same key therefore sees no project change, and the timer
        ' stays stopped until MarkDirty is called.
        If Not projectIsOpen OrElse Not projectCanWrite OrElse normalizedKey.Length = 0 Then
            Dim wasVisible = _isReminderVisible
            _projectKey = normalizedKey
            ClearDirtyState()
            Return If(wasVisible, UnsavedWorkReminderAction.Hide, UnsavedWorkReminderAction.None)
        End If

        ' A different key restarts tracking and counts an unsaved project as dirty from now. Any
        ' visible reminder is hidden, and nothing is shown on this call.
        If Not String.Equals(_projectKey, normalizedKey, StringComparison.Ordinal) Then
            Dim wasVisible = _isReminderVisible
            ResetForProject(normalizedKey, Not projectIsSaved, normalizedNow)
            Return If(wasVisible, UnsavedWorkReminderAction.Hide, UnsavedWorkReminderAction.None)
        End If

        If projectIsSaved Then
            Dim wasVisible = _isReminderVisible
            ClearDirtyState()
            Return If(wasVisible, UnsavedWorkReminderAction.Hide, UnsavedWorkReminderAction.None)
        End If

        If Not _dirtySinceUtc.HasValue Then
            Return UnsavedWorkReminderAction.None
        End If

        ' While an operation is running, the reminder is hidden but the start time and due time
        ' are kept, so the reminder can show again on the first idle call after it is due.
        If operationIsBusy Then
            If _isReminderVisible Then
                _isReminderVisible = False
                Return UnsavedWorkReminderAction.Hide
            End If
            Return UnsavedWorkReminderAction.None
        End If

        If _isReminderVisible Then
            Return UnsavedWorkReminderAction.None
        End If

        Dim normalizedInitialDelay = UnsavedWorkReminderPolicy.NormalizeDelayMinutes(initialDelayMinutes.ToString(CultureInfo.InvariantCulture), UnsavedWorkReminderPolicy.DefaultInitialDelayMinutes)
        ' Example: with changes starting at 10:00 and a 30-minute delay, the reminder is due at
        ' 10:30. After a Snooze at 10:40 with 15 minutes, it is due at 10:55, whatever the start
        ' time was.
        Dim dueAtUtc = If(_nextReminderUtc, _dirtySinceUtc.Value.AddMinutes(normalizedInitialDelay))
        If normalizedNow >= dueAtUtc Then
            _isReminderVisible = True
            Return UnsavedWorkReminderAction.Show
        End If

        Return UnsavedWorkReminderAction.None
    End Function

    Public Sub Snooze(nowUtc As DateTime, repeatDelayMinutes As Integer)
        If Not _dirtySinceUtc.HasValue Then
            Return
        End If

        Dim normalizedRepeatDelay = UnsavedWorkReminderPolicy.NormalizeDelayMinutes(repeatDelayMinutes.ToString(CultureInfo.InvariantCulture), UnsavedWorkReminderPolicy.DefaultRepeatDelayMinutes)
        _nextReminderUtc = NormalizeUtc(nowUtc).AddMinutes(normalizedRepeatDelay)
        _isReminderVisible = False
    End Sub

    Public Sub MarkSaved()
        ClearDirtyState()
    End Sub

    Public Sub MarkDirty(nowUtc As DateTime)
        ' Первая dirty-точка начинает локальный таймер; остальные не сдвигают его до сохранения.
        If _projectKey.Length = 0 OrElse _dirtySinceUtc.HasValue Then
            Return
        End If

        _dirtySinceUtc = NormalizeUtc(nowUtc)
        _nextReminderUtc = Nothing
        _isReminderVisible = False
    End Sub

    Public Function GetUnsavedDuration(nowUtc As DateTime) As TimeSpan
        If Not _dirtySinceUtc.HasValue Then
            Return TimeSpan.Zero
        End If

        Dim duration = NormalizeUtc(nowUtc) - _dirtySinceUtc.Value
        ' If nowUtc is earlier than the start time, the result is zero rather than a negative
        ' span.
        Return If(duration < TimeSpan.Zero, TimeSpan.Zero, duration)
    End Function

    Private Sub ClearDirtyState()
        _dirtySinceUtc = Nothing
        _nextReminderUtc = Nothing
        _isReminderVisible = False
    End Sub

    Private Shared Function NormalizeProjectKey(projectKey As String) As String
        Return (If(projectKey, String.Empty)).Trim()
    End Function

    Private Shared Function NormalizeUtc(value As DateTime) As DateTime
        ' Local and Unspecified values both go through ToUniversalTime, which treats Unspecified
        ' as local time.
        Return If(value.Kind = DateTimeKind.Utc, value, value.ToUniversalTime())
    End Function
End Class
