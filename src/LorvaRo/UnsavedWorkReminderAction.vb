''' <summary>
''' Reminder action for unsaved work; None is 0 and is the default.
''' </summary>
Public Enum UnsavedWorkReminderAction
    None = 0
    Show
    Hide
End Enum
