' Describes the holder of the operational lock on an open project draft: the session and
' operation, the user and machine identity, the process, the control pipe and the timing.
Namespace Automation
''' <summary>Владелец operational lock открытого project draft.</summary>
Public NotInheritable Class ProjectLockOwner
    Public Property SessionId As String = String.Empty
    Public Property OperationId As String = String.Empty
    Public Property OperationKind As String = String.Empty
    Public Property UserDisplayName As String = String.Empty
    Public Property WindowsUserName As String = String.Empty
    Public Property UserDomainName As String = String.Empty
    Public Property HostName As String = String.Empty
    ''' <summary>
    ''' Nullable, so a missing process id stays null, while the string fields default to empty text
    ''' instead.
    ''' </summary>
    Public Property ProcessId As Integer?
    Public Property AppVersion As String = String.Empty
    Public Property OpenMode As String = String.Empty
    Public Property ControlPipeName As String = String.Empty
    Public Property OpenedAtUtc As DateTime?
    Public Property LastHeartbeatUtc As DateTime?
End Class

End Namespace
