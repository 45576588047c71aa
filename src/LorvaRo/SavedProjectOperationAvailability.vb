''' <summary>
''' Whether a saved-project operation can run; Unavailable is 0 and is the default.
''' </summary>
Public Enum SavedProjectOperationAvailability
    Unavailable = 0
    Available
    SaveRequired
End Enum
