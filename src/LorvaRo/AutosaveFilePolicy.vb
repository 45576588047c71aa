''' <summary>
''' Locates autosave files on disk by pairing each properties file carrying the pr_autosave marker
''' with its plain autosave sibling. It also lists the places where a previous autosave and its
''' properties file may lie. Null or blank inputs yield no result. The path builder shares one
''' case-insensitive folder set across both helper calls, so a folder given twice contributes its
''' pair once.
''' </summary>
Public Module AutosaveFilePolicy

    Function GetLatestRecoverablePropertiesPath(searchFolder As String) As String
        Dim sanitizedSearchFolder As String = If(searchFolder, "").Trim()

        If String.IsNullOrWhiteSpace(sanitizedSearchFolder) OrElse
           Not IO.Directory.Exists(sanitizedSearchFolder) Then
            Return String.Empty
        End If

        ' Returns Nothing, not an empty string, when no properties file has a matching autosave.
        Return IO.Directory.EnumerateFiles(sanitizedSearchFolder, "*pr_autosave.xml", IO.SearchOption.TopDirectoryOnly) _
            .Where(Function(propertiesPath) IO.File.Exists(propertiesPath.Replace("pr_autosave", "autosave", StringComparison.Ordinal))) _
            .OrderByDescending(Function(propertiesPath) IO.File.GetLastWriteTimeUtc(propertiesPath)) _
            .ThenByDescending(Function(propertiesPath) propertiesPath, StringComparer.OrdinalIgnoreCase) _
            .FirstOrDefault()
    End Function

    Function GetPreviousAutosavePaths(applicationDataFolder As String, projectFolder As String, previousAutosaveFileName As String) As IReadOnlyList(Of String)
        Dim result As New List(Of String)()
        Dim sanitizedPreviousAutosaveFileName As String = If(previousAutosaveFileName, "").Trim()

        If String.IsNullOrWhiteSpace(sanitizedPreviousAutosaveFileName) Then
            Return result
        End If

        Dim knownFolders As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        AddFolderPaths(result, knownFolders, applicationDataFolder, sanitizedPreviousAutosaveFileName)
        AddFolderPaths(result, knownFolders, projectFolder, sanitizedPreviousAutosaveFileName)

        Return result
    End Function

    Private Sub AddFolderPaths(result As List(Of String), knownFolders As HashSet(Of String), folder As String, autosaveFileName As String)
        Dim sanitizedFolder As String = If(folder, "").Trim()
        ' Set.Add returns False for a trimmed folder already seen, which skips the duplicate.
        If String.IsNullOrWhiteSpace(sanitizedFolder) OrElse Not knownFolders.Add(sanitizedFolder) Then
            Return
        End If
        result.Add(IO.Path.Combine(sanitizedFolder, autosaveFileName))
        ' Each folder gives two paths, e.g. x_autosave.xml and x_pr_autosave.xml.
        result.Add(IO.Path.Combine(sanitizedFolder, autosaveFileName.Replace("autosave", "pr_autosave", StringComparison.Ordinal)))

    End Sub

End Module
