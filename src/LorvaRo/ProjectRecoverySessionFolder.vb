''' <summary>
''' Data shapes for recovery sessions. A manifest describes one session and its project and owns a
''' list of checkpoint records. An entry pairs a manifest with its session folder path and a byte
''' total. LatestCheckpoint picks the checkpoint with the newest CreatedUtc rather than relying on
''' list order.
''' </summary>
Public NotInheritable Class ProjectRecoveryCheckpointRecord
    ''' <summary>
    ''' String properties default to String.Empty rather than Nothing.
    ''' </summary>
    Public Property CheckpointId As String = String.Empty
    Public Property CreatedUtc As DateTime
    Public Property DatabaseFileName As String = String.Empty
    Public Property TreeFileName As String = String.Empty
    Public Property PropertiesFileName As String = String.Empty
    Public Property DatabaseSha256 As String = String.Empty
    Public Property DatabaseLength As Long
End Class

Public NotInheritable Class ProjectRecoveryManifest
    Public Property FormatVersion As Integer = 1
    Public Property ApplicationVersion As String = String.Empty
    Public Property SessionId As String = String.Empty
    Public Property ProjectId As String = String.Empty
    Public Property ProjectName As String = String.Empty
    Public Property OriginalProjectFolder As String = String.Empty
    Public Property OriginalDatabasePath As String = String.Empty
    Public Property PendingFilesFolder As String = String.Empty
    Public Property OpenedUtc As DateTime
    Public Property OwnerProcessId As Integer
    ''' <summary>
    ''' These are nullable, unlike OwnerProcessId and DatabaseLength, so a missing value reads as
    ''' Nothing rather than as a zero or DateTime.MinValue.
    ''' </summary>
    Public Property OwnerProcessStartUtc As DateTime?
    Public Property LastCheckpointUtc As DateTime
    Public Property LastObservedDirtyVersion As Long
    Public Property PrimaryDatabaseLastWriteUtc As DateTime?
    Public Property PrimaryDatabaseLength As Long?
    Public Property PrimaryDatabaseSha256 As String = String.Empty
    Public Property IsReadOnly As Boolean
    ''' <summary>
    ''' Starts as an empty list, so a new manifest has no checkpoints.
    ''' </summary>
    Public Property Checkpoints As New List(Of ProjectRecoveryCheckpointRecord)
End Class

Public NotInheritable Class ProjectRecoveryEntry
    Public Sub New(sessionFolder As String, manifest As ProjectRecoveryManifest, totalBytes As Long)
        Me.SessionFolder = sessionFolder
        Me.Manifest = manifest
        Me.TotalBytes = totalBytes
    End Sub

    Public ReadOnly Property SessionFolder As String
    Public ReadOnly Property Manifest As ProjectRecoveryManifest
    Public ReadOnly Property TotalBytes As Long

    Public ReadOnly Property LatestCheckpoint As ProjectRecoveryCheckpointRecord
        Get
            ' On an empty list FirstOrDefault gives Nothing. Tied CreatedUtc values keep list
            ' order because OrderByDescending is stable.
            Return Manifest.Checkpoints.OrderByDescending(Function(item) item.CreatedUtc).FirstOrDefault()
        End Get
    End Property
End Class
