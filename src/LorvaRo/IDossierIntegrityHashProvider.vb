''' <summary>
''' Status of reading a file's stored hashes; Success is 0.
''' </summary>
Public Enum DossierIntegrityHashReadStatus
    Success = 0
    Missing
    Inaccessible
    InvalidPath
    Failed
    Cancelled
End Enum

Public Interface IDossierIntegrityHashProvider
    ''' <summary>
    ''' Cancellation is polled through a callback rather than a token.
    ''' </summary>
    Function ReadHashes(filePath As String, cancellationRequested As Func(Of Boolean)) As DossierIntegrityHashReadResult
End Interface
