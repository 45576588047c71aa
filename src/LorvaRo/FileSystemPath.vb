Imports System.IO

''' <summary>
''' Windows long-path handling for System.IO calls. On Windows a full path gets the \\?\ prefix
''' (\\?\UNC\ for a share); elsewhere paths are used as they are.
''' </summary>
Friend NotInheritable Class FileSystemPath
    Private Const LongPathPrefix As String = "\\?\"
    Private Const LongUncPrefix As String = "\\?\UNC\"

    Private Sub New()
    End Sub

    Public Shared Function RemoveLongPathPrefix(pathValue As String) As String
        If String.IsNullOrEmpty(pathValue) Then Return If(pathValue, String.Empty)
        If pathValue.StartsWith(LongUncPrefix, StringComparison.OrdinalIgnoreCase) Then Return "\\" & pathValue.Substring(LongUncPrefix.Length)
        If pathValue.StartsWith(LongPathPrefix, StringComparison.Ordinal) Then Return pathValue.Substring(LongPathPrefix.Length)
        Return pathValue
    End Function

    Public Shared Function ToFileSystemPath(pathValue As String) As String
        If String.IsNullOrEmpty(pathValue) OrElse Not OperatingSystem.IsWindows() Then Return pathValue
        If pathValue.StartsWith(LongPathPrefix, StringComparison.Ordinal) Then Return pathValue
        Dim fullPath = Path.GetFullPath(pathValue)
        If fullPath.StartsWith("\\", StringComparison.Ordinal) Then Return LongUncPrefix & fullPath.Substring(2)
        Return LongPathPrefix & fullPath
    End Function

    ''' <summary>
    ''' Stored project file paths use Windows separators ("0003\FILES\x.pdf"). Resolves one
    ''' against the project folder with this system's separators; a rooted path stays rooted,
    ''' except one leading backslash ("\0003\FILES\x.pdf"), which is relative to the project.
    ''' </summary>
    Public Shared Function ResolveStoredPath(projectFolder As String, storedPath As String) As String
        If String.IsNullOrWhiteSpace(storedPath) Then Return String.Empty
        Dim storedValue = RemoveLongPathPrefix(storedPath.Trim())
        Dim projectRelative = storedValue.StartsWith("\"c) AndAlso Not storedValue.StartsWith("\\", StringComparison.Ordinal)
        Dim localPath = storedValue.Replace("\"c, Path.DirectorySeparatorChar)
        If (Path.IsPathRooted(localPath) AndAlso Not projectRelative) OrElse String.IsNullOrWhiteSpace(projectFolder) Then Return localPath
        Return Path.Combine(projectFolder, localPath.TrimStart(Path.DirectorySeparatorChar))
    End Function
End Class
