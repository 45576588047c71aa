' Works out, from the startup command line, which project folder to open, and whether a project
' lock belongs to another instance of this application on the same machine. ResolveProjectFolder
' yields an empty string whenever no folder should be opened.
Imports System.IO

Public NotInheritable Class StartupProjectOpenPolicy
	Private Sub New()
	End Sub

	''' <summary>
	''' The first argument is skipped. For example, {"app", "C:\P\x.arsdc"} gives "C:\P". Any path
	''' error returns empty.
	''' </summary>
	Public Shared Function ResolveProjectFolder(commandLineArgs As String()) As String
		If commandLineArgs Is Nothing OrElse commandLineArgs.Length <= 1 Then
			Return String.Empty
		End If

		Dim arguments = commandLineArgs.
			Skip(1).
			Select(Function(argument) If(argument, String.Empty).Trim()).
			Where(Function(argument) argument <> String.Empty).
			ToArray()

		' A leading "NEW" or a "--add-to-translations" argument anywhere means no folder is
		' opened.
		If arguments.Length = 0 OrElse
			String.Equals(arguments(0), "NEW", StringComparison.OrdinalIgnoreCase) OrElse
			arguments.Any(Function(argument) String.Equals(argument, "--add-to-translations", StringComparison.OrdinalIgnoreCase)) Then
			Return String.Empty
		End If

		Dim projectCandidate = arguments.
			FirstOrDefault(Function(argument) String.Equals(Path.GetExtension(argument), ".arsdc", StringComparison.OrdinalIgnoreCase))
		' With no .arsdc argument, the pieces are joined with spaces, so {"C:\My", "Proj"} becomes
		' the folder "C:\My Proj".
		Dim projectPath = If(String.IsNullOrWhiteSpace(projectCandidate), String.Join(" ", arguments), projectCandidate)

		Try
			Dim fullPath = Path.GetFullPath(projectPath)
			If Not String.IsNullOrWhiteSpace(projectCandidate) Then
				fullPath = Path.GetDirectoryName(fullPath)
			End If

			If String.IsNullOrWhiteSpace(fullPath) Then
				Return String.Empty
			End If

			Return Path.TrimEndingDirectorySeparator(fullPath)
		Catch
			Return String.Empty
		End Try
	End Function

	''' <summary>
	''' This is true only for a positive process id that differs from the current one, with the host
	''' name matching machineName after trimming and ignoring case.
	''' </summary>
	Public Shared Function IsLocalApplicationOwner(owner As Automation.ProjectLockOwner, machineName As String, currentProcessId As Integer) As Boolean
		If owner Is Nothing OrElse
			Not owner.ProcessId.HasValue OrElse
			owner.ProcessId.Value <= 0 OrElse
			owner.ProcessId.Value = currentProcessId OrElse
			String.IsNullOrWhiteSpace(owner.HostName) OrElse
			String.IsNullOrWhiteSpace(machineName) Then
			Return False
		End If

		Return String.Equals(owner.HostName.Trim(), machineName.Trim(), StringComparison.OrdinalIgnoreCase)
	End Function
End Class
