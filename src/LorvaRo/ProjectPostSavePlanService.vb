''' <summary>
''' Decides whether a save must be followed by a reload, returning a plan with a Boolean and a
''' diagnostic text. ForceFullReload returns at once with the Boolean true and mode Always.
''' Otherwise each set request condition adds a reason tag, and any tag at all makes the Boolean
''' true. Folder comparison goes through NormalizeProjectFolder, so different spellings of one path
''' do not count as a change.
''' </summary>
Public NotInheritable Class ProjectPostSavePlanService
    Public Function CreatePlan(request As ProjectPostSavePlanRequest) As ProjectPostSavePlan
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))

        If request.ForceFullReload Then
            Return New ProjectPostSavePlan(True, "Mode=Always")
        End If

        Dim reasons As New List(Of String)()

        If request.RestoringBackupVersion Then reasons.Add("BackupRestore")
        If request.PartialSaveOrCut Then reasons.Add("PartialSaveOrCut")
        If request.LegacyProject Then reasons.Add("LegacyProject")
        If request.TemporaryProjectDatabaseMoved Then reasons.Add("TempProjectDbMoved")
        If request.ProtectedSequenceSaved Then reasons.Add("ProtectDossier")
        If request.AdminMode Then reasons.Add("AdminMode")
        ' Two blank or null folders count as unchanged, and one blank folder against a set one
        ' counts as a change.
        If ProjectFoldersDiffer(request.OriginalProjectFolder, request.TargetProjectFolder) Then reasons.Add("ProjectFolderChanged")

        If reasons.Count > 0 Then
            Return New ProjectPostSavePlan(True, $"Mode=CriticalOnly; Critical=True; Reasons={String.Join(",", reasons)}")
        End If

        Return New ProjectPostSavePlan(False, "Mode=CriticalOnly; Critical=False")
    End Function

    Private Shared Function ProjectFoldersDiffer(originalProjectFolder As String, targetProjectFolder As String) As Boolean
        Dim original = NormalizeProjectFolder(originalProjectFolder)
        Dim target = NormalizeProjectFolder(targetProjectFolder)

        If String.IsNullOrWhiteSpace(original) AndAlso String.IsNullOrWhiteSpace(target) Then Return False
        ' The comparison ignores case, so "C:\Proj" and "c:\proj" are the same folder.
        Return Not String.Equals(original, target, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function NormalizeProjectFolder(folder As String) As String
        ' Null is treated as empty, and whitespace-only input returns empty.
        Dim normalized = If(folder, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return String.Empty

        Try
            ' GetFullPath resolves relative segments, and if it throws, the trimmed input is kept
            ' and compared as is.
            normalized = System.IO.Path.GetFullPath(normalized)
        Catch
        End Try

        ' Trailing separators are stripped, so "C:\Proj\" and "C:\Proj" compare equal.
        Return normalized.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar)
    End Function
End Class
