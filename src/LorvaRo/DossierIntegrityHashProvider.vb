Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Reads a dossier file once and returns its MD5, SHA-1, SHA-256 and the legacy MD5LikeHash.
''' Hex values are lower case; stored values are compared without regard to case.
''' </summary>
Public NotInheritable Class DossierIntegrityHashProvider
    Implements IDossierIntegrityHashProvider

    Private Const BufferSize As Integer = 1024 * 1024

    Public Function ReadHashes(filePath As String, cancellationRequested As Func(Of Boolean)) As DossierIntegrityHashReadResult Implements IDossierIntegrityHashProvider.ReadHashes
        If String.IsNullOrWhiteSpace(filePath) Then
            Return New DossierIntegrityHashReadResult With {.Status = DossierIntegrityHashReadStatus.InvalidPath, .ErrorMessage = "The file path is empty."}
        End If

        Try
            Using stream As New FileStream(FileSystemPath.ToFileSystemPath(filePath), FileMode.Open, FileAccess.Read, FileShare.Read, BufferSize, FileOptions.SequentialScan)
                Using md5Hash = IncrementalHash.CreateHash(HashAlgorithmName.MD5),
                      sha1Hash = IncrementalHash.CreateHash(HashAlgorithmName.SHA1),
                      sha256Hash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
                    Dim buffer(BufferSize - 1) As Byte
                    Do
                        If cancellationRequested IsNot Nothing AndAlso cancellationRequested() Then
                            Return New DossierIntegrityHashReadResult With {.Status = DossierIntegrityHashReadStatus.Cancelled}
                        End If
                        Dim count = stream.Read(buffer, 0, buffer.Length)
                        If count = 0 Then Exit Do
                        md5Hash.AppendData(buffer, 0, count)
                        sha1Hash.AppendData(buffer, 0, count)
                        sha256Hash.AppendData(buffer, 0, count)
                    Loop
                    Dim md5Bytes = md5Hash.GetHashAndReset()
                    Return New DossierIntegrityHashReadResult With {
                        .Status = DossierIntegrityHashReadStatus.Success,
                        .Hashes = New DossierIntegrityHashes With {
                            .LegacyMd5 = ToLegacyMd5(md5Bytes),
                            .Md5 = Convert.ToHexString(md5Bytes).ToLowerInvariant(),
                            .Sha1 = Convert.ToHexString(sha1Hash.GetHashAndReset()).ToLowerInvariant(),
                            .Sha256 = Convert.ToHexString(sha256Hash.GetHashAndReset()).ToLowerInvariant()
                        }
                    }
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is FileNotFoundException OrElse TypeOf ex Is DirectoryNotFoundException
            Return New DossierIntegrityHashReadResult With {.Status = DossierIntegrityHashReadStatus.Missing, .ErrorMessage = ex.Message}
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is PathTooLongException
            Return New DossierIntegrityHashReadResult With {.Status = DossierIntegrityHashReadStatus.InvalidPath, .ErrorMessage = ex.Message}
        Catch ex As Exception When TypeOf ex Is UnauthorizedAccessException OrElse FileLockErrorPolicy.IsFileLockContention(ex)
            Return New DossierIntegrityHashReadResult With {.Status = DossierIntegrityHashReadStatus.Inaccessible, .ErrorMessage = ex.Message}
        Catch ex As IOException
            Return New DossierIntegrityHashReadResult With {.Status = DossierIntegrityHashReadStatus.Failed, .ErrorMessage = ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' The legacy MD5LikeHash: each MD5 byte in hex without its leading zero, so 0x0A gives "a"
    ''' and the text is 16 to 32 characters long.
    ''' </summary>
    Public Shared Function ToLegacyMd5(md5Bytes As Byte()) As String
        Dim text As New StringBuilder(32)
        For Each value In md5Bytes
            text.Append(value.ToString("x", Globalization.CultureInfo.InvariantCulture))
        Next
        Return text.ToString()
    End Function
End Class
