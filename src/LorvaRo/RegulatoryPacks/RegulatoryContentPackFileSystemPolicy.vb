' Protects regulatory pack folders from reparse points (such as symbolic links and junctions)
' before they are read or deleted. Each public walk first checks the existing ancestors of the
' full path. It then visits the tree, reads each entry's attributes and throws a
' RegulatoryContentPackException at the first reparse point. Deletion clears contents depth-first,
' re-checks each directory just before removing it, and accepts only a target whose immediate
' parent is the expected one. All members are Shared and hold no state.
Namespace RegulatoryPacks
    ''' <summary>IO-local defense against reparse-point traversal and deletion.</summary>
    Friend NotInheritable Class RegulatoryContentPackFileSystemPolicy
        Private Sub New()
        End Sub

        Public Shared Sub EnsureExistingChainHasNoReparsePoints(pathValue As String)
            ' Trimming the trailing separator matters because GetDirectoryName("C:\packs\a\")
            ' returns "C:\packs\a", which would check the same folder twice before moving up.
            Dim current = IO.Path.TrimEndingDirectorySeparator(IO.Path.GetFullPath(pathValue))

            Do While Not String.IsNullOrWhiteSpace(current)
                ' Levels that do not exist yet are skipped, so a path that is about to be created
                ' can still be checked.
                EnsureExistingPathIsNotReparsePoint(current)
                Dim parent = IO.Path.GetDirectoryName(current)
                ' GetDirectoryName returns Nothing at a root such as "C:\", which ends the walk.
                ' The equality test also stops the loop if the parent stops getting shorter.
                If String.IsNullOrWhiteSpace(parent) OrElse String.Equals(parent, current, StringComparison.OrdinalIgnoreCase) Then
                    Exit Do
                End If

                current = parent
            Loop
        End Sub

        Public Shared Sub EnsureDirectoryTreeHasNoReparsePoints(rootPath As String, cancellationToken As Threading.CancellationToken)
            Dim root = IO.Path.GetFullPath(rootPath)
            If Not IO.Directory.Exists(root) Then
                Throw New IO.DirectoryNotFoundException(root)
            End If

            ' The stack walk below starts at root, so the folders above it are checked here.
            EnsureExistingChainHasNoReparsePoints(root)
            ' An explicit stack avoids deep recursion. Visiting is depth-first, and the most
            ' recently pushed subdirectory is visited first.
            Dim pending = New Stack(Of String)()
            pending.Push(root)

            Do While pending.Count > 0
                cancellationToken.ThrowIfCancellationRequested()
                Dim directory = pending.Pop()
                ' The popped directory is checked again because it may have been replaced since it
                ' was pushed.
                EnsureDirectory(directory)

                For Each child In IO.Directory.EnumerateFileSystemEntries(directory, "*", IO.SearchOption.TopDirectoryOnly)
                    cancellationToken.ThrowIfCancellationRequested()
                    Dim attributes = IO.File.GetAttributes(child)
                    If (attributes And IO.FileAttributes.ReparsePoint) <> 0 Then
                        Throw ReparsePointError(child)
                    End If
                    If (attributes And IO.FileAttributes.Directory) <> 0 Then
                        pending.Push(child)
                    End If

                Next
            Loop
        End Sub

        ''' <summary>
        ''' Uses the same traversal as EnsureDirectoryTreeHasNoReparsePoints, but also collects
        ''' every non-directory entry. A tree with no files returns an empty list, and the order
        ''' follows the stack rather than any sort.
        ''' </summary>
        Public Shared Function EnumerateFilesWithoutReparsePoints(rootPath As String, cancellationToken As Threading.CancellationToken) As IReadOnlyList(Of String)
            Dim root = IO.Path.GetFullPath(rootPath)
            If Not IO.Directory.Exists(root) Then
                Throw New IO.DirectoryNotFoundException(root)
            End If

            EnsureExistingChainHasNoReparsePoints(root)
            Dim files = New List(Of String)()
            Dim pending = New Stack(Of String)()
            pending.Push(root)

            Do While pending.Count > 0
                cancellationToken.ThrowIfCancellationRequested()
                Dim directory = pending.Pop()
                EnsureDirectory(directory)

                For Each child In IO.Directory.EnumerateFileSystemEntries(directory, "*", IO.SearchOption.TopDirectoryOnly)
                    cancellationToken.ThrowIfCancellationRequested()
                    Dim attributes = IO.File.GetAttributes(child)
                    If (attributes And IO.FileAttributes.ReparsePoint) <> 0 Then
                        Throw ReparsePointError(child)
                    End If
                    If (attributes And IO.FileAttributes.Directory) <> 0 Then
                        pending.Push(child)
                    Else
                        files.Add(child)
                    End If

                Next
            Loop

            Return files
        End Function

        Public Shared Sub DeleteDirectoryTreeWithoutFollowingReparsePoints(expectedParent As String, directoryPath As String)
            Dim parent = IO.Path.TrimEndingDirectorySeparator(IO.Path.GetFullPath(expectedParent))
            Dim target = IO.Path.TrimEndingDirectorySeparator(IO.Path.GetFullPath(directoryPath))
            ' The comparison ignores case. For example, with parent "C:\packs", the target
            ' "C:\packs\a\b" has directory name "C:\packs\a" and is rejected. Segments like ".."
            ' are already resolved by GetFullPath.
            If Not String.Equals(IO.Path.GetDirectoryName(target), parent, StringComparison.OrdinalIgnoreCase) Then
                Throw New IO.IOException("The regulatory pack cleanup path is outside its expected parent.")
            End If

            ' A target that is already gone is treated as done.
            If Not IO.Directory.Exists(target) Then Return
            EnsureExistingChainHasNoReparsePoints(target)
            DeleteDirectoryContents(target)
            ' The target is checked again right before removal, after its contents were cleared.
            EnsureNotReparsePoint(target)
            ' A non-recursive delete fails if anything is left, instead of walking the tree
            ' itself.
            IO.Directory.Delete(target, False)
        End Sub

        Public Shared Sub EnsureNotReparsePoint(pathValue As String)
            If (IO.File.GetAttributes(pathValue) And IO.FileAttributes.ReparsePoint) <> 0 Then
                Throw ReparsePointError(pathValue)
            End If
        End Sub

        ''' <summary>
        ''' Only missing-path errors are ignored. Any other IO failure still propagates.
        ''' </summary>
        Private Shared Sub EnsureExistingPathIsNotReparsePoint(pathValue As String)
            Try
                EnsureNotReparsePoint(pathValue)
            Catch ex As IO.FileNotFoundException
            Catch ex As IO.DirectoryNotFoundException
            End Try
        End Sub

        Private Shared Sub EnsureDirectory(pathValue As String)
            Dim attributes = IO.File.GetAttributes(pathValue)
            If (attributes And IO.FileAttributes.ReparsePoint) <> 0 Then
                Throw ReparsePointError(pathValue)
            End If
            ' Catches a file sitting where a directory was expected, including the root passed by
            ' a caller.
            If (attributes And IO.FileAttributes.Directory) = 0 Then
                Throw New IO.IOException("Expected a regulatory pack directory: " & pathValue)
            End If
        End Sub

        Private Shared Sub DeleteDirectoryContents(directoryPath As String)
            EnsureDirectory(directoryPath)
            For Each child In IO.Directory.EnumerateFileSystemEntries(directoryPath, "*", IO.SearchOption.TopDirectoryOnly)
                Dim attributes = IO.File.GetAttributes(child)
                If (attributes And IO.FileAttributes.ReparsePoint) <> 0 Then
                    Throw ReparsePointError(child)
                End If
                If (attributes And IO.FileAttributes.Directory) <> 0 Then
                    ' Children are emptied first so the non-recursive delete can succeed, and the
                    ' child is re-checked just before it is removed.
                    DeleteDirectoryContents(child)
                    EnsureDirectory(child)
                    IO.Directory.Delete(child, False)
                Else
                    IO.File.Delete(child)
                End If
            Next
        End Sub

        Private Shared Function ReparsePointError(pathValue As String) As RegulatoryContentPackException
            ' The fixed code string lets callers tell this failure apart from other pack errors.
            Return New RegulatoryContentPackException(
                "PACK_REPARSE_POINT_BLOCKED",
                "Reparse points are not allowed in a regulatory pack path: " & pathValue)
        End Function
    End Class
End Namespace
