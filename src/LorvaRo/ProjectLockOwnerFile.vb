' Reads, rewrites and opens guard handles on a shared owner file, running every file operation
' through a short retry loop for lock contention. Each entry point builds a lambda that opens a
' FileStream with a chosen mode, access and sharing. It hands that lambda and a stage label to
' WithContentionRetry. The helper reruns the lambda until it succeeds, fails with an error that is
' not contention, or about two seconds pass. The guard methods return open streams whose FileShare
' flags limit what other openers may do until the caller disposes them.
Imports System.IO
Imports System.Text
Imports System.Threading

Public NotInheritable Class ProjectLockOwnerFile
    ''' <summary>
    ''' Total budget for one operation across all attempts, measured from the first attempt rather
    ''' than reset per retry.
    ''' </summary>
    Private Const ContentionTimeoutMilliseconds As Integer = 2000
    ''' <summary>
    ''' Pause between attempts; the final pause is cut to whatever budget remains.
    ''' </summary>
    Private Const RetryDelayMilliseconds As Integer = 50

    ''' <summary>
    ''' Private constructor, so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Shares Read and Delete but not Write, so concurrent readers and deleters are allowed while
    ''' writers are refused. A byte order mark, if present, picks the encoding; otherwise UTF-8 is
    ''' used.
    ''' </summary>
    Public Shared Function ReadAllText(ownerPath As String) As String
        Return WithContentionRetry(ownerPath, "read_owner_info", Function()
                                                                     Using stream As New FileStream(ownerPath,
                                                                                                    FileMode.Open,
                                                                                                    FileAccess.Read,
                                                                                                    FileShare.Read Or FileShare.Delete)
                                                                         Using reader As New StreamReader(stream, Encoding.UTF8,
                                                                                                          detectEncodingFromByteOrderMarks:=True)
                                                                             Return reader.ReadToEnd()
                                                                         End Using
                                                                     End Using
                                                                 End Function)
    End Function

    ''' <summary>
    ''' The caller owns and must dispose the returned read-only stream. The default OpenOrCreate
    ''' creates an empty file if none exists, and FileShare.ReadWrite lets others keep reading and
    ''' writing while it is held.
    ''' </summary>
    Friend Shared Function OpenGuard(ownerPath As String,
                                     Optional mode As FileMode = FileMode.OpenOrCreate) As FileStream
        Return WithContentionRetry(ownerPath, "open_owner_file", Function()
                                                                     Return New FileStream(ownerPath, mode,
                                                                                           FileAccess.Read,
                                                                                           FileShare.ReadWrite)
                                                                 End Function)
    End Function

    ''' <summary>
    ''' Unlike OpenGuard, the file must already exist and only Read is shared, so while the returned
    ''' stream is open, other opens for writing or deleting fail.
    ''' </summary>
    Friend Shared Function OpenRecoveryGuard(ownerPath As String) As FileStream
        Return WithContentionRetry(ownerPath, "protect_owner_for_reconnect", Function()
                                                                                   Return New FileStream(ownerPath,
                                                                                                         FileMode.Open,
                                                                                                         FileAccess.Read,
                                                                                                         FileShare.Read,
                                                                                                         1)
                                                                               End Function)
    End Function

    Friend Shared Sub WriteAllText(ownerPath As String, json As String)
        ' Encoded once outside the retry so every attempt writes the same bytes;
        ' UTF8Encoding(False) emits no byte order mark.
        Dim bytes As Byte() = New UTF8Encoding(False).GetBytes(json)
        WithContentionRetry(ownerPath, "write_owner_info", Function()
                                                               Using stream As New FileStream(ownerPath,
                                                                                              FileMode.Open,
                                                                                              FileAccess.Write,
                                                                                              FileShare.Read)
                                                                   stream.Write(bytes, 0, bytes.Length)
                                                                   ' Truncating after the write drops any old tail: 120
                                                                   ' old bytes overwritten by 80 new ones leaves a
                                                                   ' length of 80.
                                                                   stream.SetLength(bytes.Length)
                                                                   ' Flush(True) also flushes operating-system buffers
                                                                   ' to disk, not just the stream's own buffer.
                                                                   stream.Flush(True)
                                                               End Using
                                                               ' Placeholder result so the lambda fits Func(Of T).
                                                               Return True
                                                           End Function)
    End Sub

    Private Shared Function WithContentionRetry(Of T)(ownerPath As String,
                                                     stage As String,
                                                     operation As Func(Of T)) As T
        Dim timer = Stopwatch.StartNew()
        Do
            Try
                Return operation()
            Catch ex As Exception
                ' Every failed attempt is recorded with its stage and path, including ones that
                ' are then retried.
                ProjectWriteLockErrorPolicy.RecordProjectWriteLockFailureDetails(ex, stage, ownerPath)
                Dim remaining = ContentionTimeoutMilliseconds - timer.ElapsedMilliseconds
                ' For example, a failure at 1980 ms leaves 20, so the loop sleeps 20 ms, and the
                ' next failure at 2000 ms or later rethrows the original exception.
                If Not FileLockErrorPolicy.IsFileLockContention(ex) OrElse remaining <= 0 Then
                    Throw
                End If
                Thread.Sleep(CInt(Math.Min(RetryDelayMilliseconds, remaining)))
            End Try
        Loop
    End Function

End Class
