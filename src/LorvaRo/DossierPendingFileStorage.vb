''' <summary>
''' Utility class for managing the file system area that temporarily stores files
''' injected during the new-dossier wizard before a final destination is known.
'''
''' Folder structure:
'''     [AppData]\LorvaRo\PENDINGFILES\{AppSessionId}\{BatchGuid}\filename.ext
'''
''' Each wizard step invocation gets its own batch folder so that:
'''   - Source paths are concrete and unambiguous.
'''   - A failed operation leaves the previous batch intact; the UI can retry.
'''   - A successful operation tells us exactly which specific files were consumed.
'''
''' Final cleanup is performed after a successful dossier creation. Crash recovery
''' may be layered above this utility by callers with a reliable pending-file catalog.
''' </summary>
Public NotInheritable Class DossierPendingFileStorage
    ''' <summary>Sub-folder name inside the application data folder.</summary>
    Public Const RootFolderName As String = "PENDINGFILES"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the session-level root folder for a given application session.
    ''' </summary>
    ''' <param name="applicationDataFolder">Root application data path (ApplicationConfiguration.ApplicationDataFolder).</param>
    ''' <param name="sessionId">Unique identifier for the current application run.</param>
    Public Shared Function GetSessionFolder(applicationDataFolder As String, sessionId As String) As String
        If String.IsNullOrWhiteSpace(applicationDataFolder) Then
            Throw New ArgumentException("Application data folder is required.", NameOf(applicationDataFolder))
        End If

        Dim parsedSessionId As Guid
        ' Requiring a GUID keeps separators and ".." out of the session segment and fixes one
        ' spelling per session.
        If Not Guid.TryParse(sessionId, parsedSessionId) Then
            Throw New ArgumentException("A valid session identifier is required.", NameOf(sessionId))
        End If

        ' A relative data folder is resolved against the current directory.
        Return IO.Path.Combine(IO.Path.GetFullPath(applicationDataFolder), RootFolderName, parsedSessionId.ToString("D"))
    End Function

    ''' <summary>
    ''' Creates and returns a new per-step batch folder inside the session folder.
    ''' The caller is responsible for copying or moving files into it.
    ''' </summary>
    Public Shared Function CreateBatchFolder(applicationDataFolder As String, sessionId As String) As String
        ' A fresh GUID per call means a new batch never reuses or overwrites an earlier batch's
        ' files.
        Dim batchFolder = IO.Path.Combine(GetSessionFolder(applicationDataFolder, sessionId), Guid.NewGuid().ToString("D"))
        IO.Directory.CreateDirectory(batchFolder)
        Return batchFolder
    End Function

    ''' <summary>
    ''' Removes the entire session storage area, including all batch subfolders.
    ''' Called after successful dossier creation has absorbed all temporary files locally.
    ''' </summary>
    Public Shared Sub CleanupSessionFolder(applicationDataFolder As String, sessionId As String)
        Dim sessionFolder = GetSessionFolder(applicationDataFolder, sessionId)
        If IO.Directory.Exists(sessionFolder) Then
            ' The delete is recursive, so every batch folder and file of this session is removed.
            IO.Directory.Delete(sessionFolder, True)
        End If

        ' If the PENDINGFILES root is now empty, clean it up too.
        Dim rootFolder = IO.Path.GetDirectoryName(sessionFolder)
        ' The root is removed only when empty, so other sessions' folders survive. The
        ' non-recursive delete throws rather than removing any contents.
        If IO.Directory.Exists(rootFolder) AndAlso Not IO.Directory.EnumerateFileSystemEntries(rootFolder).Any() Then
            IO.Directory.Delete(rootFolder, False)
        End If
    End Sub
End Class
