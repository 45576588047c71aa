' Chooses the root folder for auxiliary user-data folders. The root is the given application data
' path itself, or its parent when that path ends in a folder named EXECUTABLES, so the auxiliary
' folders sit beside that folder.
Imports System.IO

''' <summary>
''' Определяет корень пользовательских данных для вспомогательных папок рядом с EXECUTABLES.
''' </summary>
Public NotInheritable Class UserDataStoragePolicy
    Public Const ExecutablesFolderName As String = "EXECUTABLES"

    Private Sub New()
    End Sub

    Public Shared Function ResolveRoot(appDataPath As String) As String
        If String.IsNullOrWhiteSpace(appDataPath) Then
            Throw New ArgumentException("Application data folder is required.", NameOf(appDataPath))
        End If

        ' The path is made absolute and its trailing separator is removed, so GetFileName returns
        ' the last folder name. The name check ignores case, so C:\Data\Executables\ resolves to
        ' C:\Data, while C:\Data resolves to itself.
        Dim normalizedAppDataPath = Path.TrimEndingDirectorySeparator(Path.GetFullPath(appDataPath))
        If String.Equals(Path.GetFileName(normalizedAppDataPath), ExecutablesFolderName, StringComparison.OrdinalIgnoreCase) Then
            Dim parentDirectory = Directory.GetParent(normalizedAppDataPath)
            If parentDirectory Is Nothing Then
                Throw New ArgumentException("The EXECUTABLES folder must have a parent folder.", NameOf(appDataPath))
            End If

            Return parentDirectory.FullName
        End If

        Return normalizedAppDataPath
    End Function

    Public Shared Function GetSiblingFolder(appDataPath As String, folderName As String) As String
        If String.IsNullOrWhiteSpace(folderName) Then
            Throw New ArgumentException("User data folder name is required.", NameOf(folderName))
        End If

        ' ResolveRoot's checks on appDataPath still apply here, and folderName is appended to the
        ' root as given.
        Return Path.Combine(ResolveRoot(appDataPath), folderName)
    End Function
End Class
