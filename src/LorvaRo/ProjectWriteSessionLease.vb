' Holds exclusive handles on a project folder's session file and writer-record file for the life
' of a writer, and checks on demand that it still owns them. WriteOwner publishes a JSON record
' that later verification compares with the file, and Dispose clears that record and releases
' every handle. When probing the session handle fails with one of a fixed set of I/O errors, the
' lease holds a recovery guard, drops its old handles and reopens the files with FileMode.Open,
' staying pending until that succeeds. Once ownership is lost, the instance stays lost.
Imports System.IO

''' <summary>
''' Owns the process-lifetime write-session sentinel and writer record.
''' The Windows lock is intentionally exclusive for this version so a
''' second process cannot observe partial project data.
''' </summary>
Public NotInheritable Class ProjectWriteSessionLease
    Implements IDisposable

    Public Const SessionFileName As String = "write-session.txt"
    Public Const OwnerFileName As String = "write-lock-owner.json"
    Public Const LegacyFileName As String = "write.lock"

    Private ReadOnly _ownerPath As String
    Private _ownerGuard As FileStream
    Private _stream As FileStream
    Private _ownerPublished As Boolean
    ''' <summary>
    ''' Exact JSON last written by WriteOwner; VerifyOwnerRecord compares the file against it
    ''' ordinally.
    ''' </summary>
    Private _publishedOwnerJson As String
    Private ReadOnly _openStream As Func(Of String, FileMode, FileStream)
    ''' <summary>
    ''' Held on the writer record during a reconnect, and left held if an attempt fails before
    ''' finishing; Dispose releases it.
    ''' </summary>
    Private _recoveryGuard As FileStream
    ''' <summary>
    ''' Set when a reconnect drops the old handles and cleared when reacquisition succeeds; while
    ''' set, WriteOwner refuses and VerifyOwnership retries the reconnect.
    ''' </summary>
    Private _reconnectPending As Boolean
    ''' <summary>
    ''' Set only by LoseOwnership and never cleared.
    ''' </summary>
    Private _ownershipLost As Boolean

    Private Sub New(stream As FileStream, ownerGuard As FileStream, ownerPath As String, openStream As Func(Of String, FileMode, FileStream))
        _stream = stream
        _ownerGuard = ownerGuard
        _ownerPath = ownerPath
        _openStream = openStream
    End Sub

    ''' <summary>
    ''' A successful reconnect disposes the previous handle and replaces it, so a reference taken
    ''' earlier may no longer be usable.
    ''' </summary>
    Public ReadOnly Property Stream As FileStream
        Get
            Dim value = _stream
            If value Is Nothing Then Throw New ObjectDisposedException(NameOf(ProjectWriteSessionLease))
            Return value
        End Get
    End Property

    Public Shared Function GetSessionPaths(transFolder As String) As String()
        Return {
            Path.Combine(transFolder, SessionFileName),
            Path.Combine(transFolder, LegacyFileName)
        }
    End Function

    ''' <summary>
    ''' FileShare.None makes any second opener of the session file fail while this lease holds it.
    ''' </summary>
    Public Shared Function Acquire(transFolder As String) As ProjectWriteSessionLease
        Return Acquire(transFolder, Function(filePath, mode) New FileStream(filePath, mode, FileAccess.ReadWrite, FileShare.None, 1))
    End Function

    Friend Shared Function Acquire(transFolder As String, openStream As Func(Of String, FileMode, FileStream)) As ProjectWriteSessionLease
        Return AcquireCore(transFolder, openStream, FileMode.OpenOrCreate)
    End Function

    Private Shared Function AcquireCore(transFolder As String, openStream As Func(Of String, FileMode, FileStream), mode As FileMode) As ProjectWriteSessionLease
        Dim stream As FileStream = Nothing
        Dim guard As FileStream = Nothing
        ' phase and pathForFailure advance with each step, so a failure is recorded against the
        ' step and file where it happened.
        Dim phase = "open_lock_file"
        Dim pathForFailure = Path.Combine(transFolder, SessionFileName)

        Try
            stream = openStream(pathForFailure, mode)

            Dim ownerPath = Path.Combine(transFolder, OwnerFileName)
            phase = "open_owner_file"
            pathForFailure = ownerPath
            guard = ProjectLockOwnerFile.OpenGuard(ownerPath, mode)

            ' Preserve and observe the legacy side file as a compatibility
            ' filter. The real critical section is the exclusive handle above.
            phase = "probe_legacy_lock"
            pathForFailure = Path.Combine(transFolder, LegacyFileName)
            Try
                Using probe = New FileStream(pathForFailure, FileMode.Open, FileAccess.Read,
                                             FileShare.ReadWrite Or FileShare.Delete)
                End Using
            Catch ex As FileNotFoundException
            End Try

            Return New ProjectWriteSessionLease(stream, guard, ownerPath, openStream)

        Catch exception As Exception
            ' Whatever was already opened is released before rethrowing, so a failed acquisition
            ' holds nothing; the legacy probe tolerates only FileNotFoundException.
            ProjectWriteLockErrorPolicy.RecordProjectWriteLockFailureDetails(exception, phase, pathForFailure)
            guard?.Dispose()
            stream?.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The stored copy becomes the value that verification must find in the file, so a record
    ''' rewritten by anyone else counts as lost ownership.
    ''' </summary>
    Public Sub WriteOwner(json As String)
        If _stream Is Nothing Then Throw New ObjectDisposedException(NameOf(ProjectWriteSessionLease))
        If _reconnectPending OrElse _ownershipLost Then
            Throw New ProjectWriteOwnershipLostException("Project lock ownership has not been verified.")
        End If

        WriteOwnerCore(json)
        _ownerPublished = True
        _publishedOwnerJson = json
    End Sub

    ''' <summary>
    ''' Loss is checked before disposal, so a lost lease reports loss even after Dispose. A pending
    ''' reconnect is retried instead of probing. Otherwise the session handle gets a real write; a
    ''' reconnectable I/O failure starts a reconnect, and on success the record must still match
    ''' what WriteOwner published, so calling this before WriteOwner loses ownership.
    ''' </summary>
    Public Sub VerifyOwnership()
        If _ownershipLost Then
            Throw New ProjectWriteOwnershipLostException("Project writer ownership was lost.")
        End If
        If _stream Is Nothing Then Throw New ObjectDisposedException(NameOf(ProjectWriteSessionLease))
        If _reconnectPending Then
            ReconnectOwnership()
            Exit Sub
        End If
        If Not _stream.CanRead OrElse _ownerGuard Is Nothing OrElse Not _ownerGuard.CanRead Then
            LoseOwnership("The original project lock handle is no longer available.")
        End If
        Try
            ProbeHandle(_stream)
        Catch ex As IOException When IsReconnectableHandleFailure(ex)
            DossierDiagnosticLog.Step(
                "ProjectWriteLock",
                "reconnect.before",
                Path.GetDirectoryName(_ownerPath),
                "HResult=" & ex.HResult.ToString(Globalization.CultureInfo.InvariantCulture))
            ReconnectOwnership()
            Exit Sub
        End Try
        VerifyOwnerRecord()
    End Sub

    ''' <summary>
    ''' Rewrites the first byte with its own value and flushes to disk, so a broken handle raises
    ''' IOException here rather than at a later write; the position is restored. An empty file gains
    ''' one zero byte because ReadByte returns -1.
    ''' </summary>
    Private Shared Sub ProbeHandle(stream As FileStream)
        Dim position = stream.Position
        stream.Position = 0
        Dim current = stream.ReadByte()
        stream.Position = 0
        stream.WriteByte(CByte(If(current < 0, 0, current)))
        stream.Flush(True)
        stream.Position = position
    End Sub

    Private Sub VerifyOwnerRecord()
        If Not _ownerPublished OrElse Not String.Equals(
                ProjectLockOwnerFile.ReadAllText(_ownerPath),
                _publishedOwnerJson,
                StringComparison.Ordinal) Then
            LoseOwnership("The project writer record no longer belongs to this session.")
        End If
    End Sub

    ''' <summary>
    ''' Checks the record under a recovery guard before touching the old handles, then reacquires
    ''' with FileMode.Open so missing files are reported, not recreated. Old handles are dropped
    ''' only on the first attempt. If reacquisition throws anything but FileNotFoundException, the
    ''' reconnect stays pending for the next VerifyOwnership.
    ''' </summary>
    Private Sub ReconnectOwnership()
        Dim candidateGuard As FileStream = Nothing
        Dim candidateRetained = False
        Try
            candidateGuard = ProjectLockOwnerFile.OpenRecoveryGuard(_ownerPath)
            VerifyOwnerRecord()
            candidateRetained = True
        Catch ex As FileNotFoundException
            LoseOwnership("The project writer record is missing.")
        Finally
            If Not candidateRetained Then candidateGuard?.Dispose()
        End Try
        _recoveryGuard?.Dispose()
        _recoveryGuard = candidateGuard

        If Not _reconnectPending Then
            _reconnectPending = True
            Try
                _ownerGuard?.Dispose()
            Finally
                _ownerGuard = Nothing
                Try
                    ' Disposing a handle that already failed can throw while flushing; the error
                    ' is ignored because the handle is being replaced.
                    _stream.Dispose()
                Catch ex As IOException
                End Try
            End Try
        End If

        Try
            Using acquired = AcquireCore(Path.GetDirectoryName(_ownerPath), _openStream, FileMode.Open)
                VerifyOwnerRecord()
                ProbeHandle(acquired.Stream)
                ' Handles are moved out and the temporary lease's fields cleared, so its disposal
                ' at End Using returns at once and leaves them open.
                _stream = acquired._stream
                _ownerGuard = acquired._ownerGuard
                acquired._stream = Nothing
                acquired._ownerGuard = Nothing
                _reconnectPending = False
            End Using
        Catch ex As FileNotFoundException
            LoseOwnership("The project lock files are missing.")
        End Try
        _recoveryGuard.Dispose()
        _recoveryGuard = Nothing
        DossierDiagnosticLog.Step("ProjectWriteLock", "reconnect.complete", Path.GetDirectoryName(_ownerPath), "")
    End Sub

    Private Sub LoseOwnership(message As String)
        _ownershipLost = True
        _ownerPublished = False
        Throw New ProjectWriteOwnershipLostException(message)
    End Sub

    ''' <summary>
    ''' Requires the upper 16 bits to be 8007 hex and the low 16 bits to be in the list:
    ''' &amp;H80070040 gives 8007 and 64, so it qualifies, while &amp;H80040040 fails the first
    ''' test.
    ''' </summary>
    Private Shared Function IsReconnectableHandleFailure(ex As IOException) As Boolean
        If (ex.HResult And &HFFFF0000UI) <> &H80070000UI Then Return False
        Select Case ex.HResult And &HFFFF
            Case 6, 53, 59, 64, 67, 121, 1201, 1222, 1231, 1232, 1236
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Dispose then skips the null write, so the current record stays in the file.
    ''' </summary>
    Public Sub PreserveOwnerRecordOnDispose()
        _ownerPublished = False
    End Sub

    Private Sub WriteOwnerCore(json As String)
        ProjectLockOwnerFile.WriteAllText(_ownerPath, json)
    End Sub

    ''' <summary>
    ''' Only the first call acts, because it clears _stream. The record becomes null only when this
    ''' session published it and still owns it; the nested Finally blocks release the recovery
    ''' guard, owner guard and session handle in that order even if an earlier release throws.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim stream = _stream
        If stream Is Nothing Then Return
        _stream = Nothing
        Try
            If _ownerPublished AndAlso Not _reconnectPending AndAlso Not _ownershipLost Then
                ' Keep the record file present.
                Try
                    WriteOwnerCore("null")
                Catch
                End Try
            End If
        Finally
            Try
                Try
                    _recoveryGuard?.Dispose()
                    _recoveryGuard = Nothing
                Finally
                    _ownerGuard?.Dispose()
                    _ownerGuard = Nothing
                End Try
            Finally
                stream.Dispose()
            End Try
        End Try
    End Sub
End Class

Public NotInheritable Class ProjectWriteOwnershipLostException
    Inherits IOException

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
