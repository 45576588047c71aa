' Holds the reply to a "status" automation command as a plain property bag serialized with
' System.Text.Json; its reference members start as empty strings or Nothing, so a producer fills
' in only what it observed.
Namespace Automation
Public NotInheritable Class ProjectStatusResult
    Public Property Success As Boolean

    Public Property Command As String = "status"

    Public Property ProjectPath As String = String.Empty

    Public Property ProjectExists As Boolean

    Public Property ProjectValid As Boolean

    Public Property EntryFileExists As Boolean

    Public Property Properties As ProjectPropertiesInfo = Nothing

    Public Property Sequences As List(Of ProjectSequenceInfo) = Nothing

    Public Property State As String = String.Empty

    Public Property OpenMode As String = String.Empty

    ''' <summary>
    ''' Nullable, so a reply can leave the lock state unset instead of reporting False.
    ''' </summary>
    Public Property WriteLockHeld As Boolean?

    Public Property Owner As ProjectLockOwner = Nothing

    Public Property Readers As List(Of ProjectLockOwner) = Nothing

    Public Property ReaderTracking As String = "cooperative-v1"

    Public Property VisibilityComplete As Boolean = False

    Public Property ObservedAtUtc As DateTime

    Public Property ValidationMessage As String = Nothing

    Public Property InspectionComplete As Boolean

    Public Property InspectionMessage As String = Nothing

    ''' <summary>
    ''' Serialized under the JSON name "error" rather than the property name.
    ''' </summary>
    <System.Text.Json.Serialization.JsonPropertyName("error")>
    Public Property ErrorInfo As AutomationError = Nothing
End Class
End Namespace
