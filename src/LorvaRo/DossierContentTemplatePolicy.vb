' Decides which .dotx template dossier content uses: a per-user copy under the app data area if
' one exists, otherwise the template shipped in the application's content folder. Every method
' builds the user location through the same path helpers, so resolving, creating, restoring and
' checking all agree. The only state is whether the user copy exists: EnsureEditableUserTemplate
' creates it and RestoreBuiltInTemplate deletes it, which switches ResolveActiveTemplatePath
' between the two files.
Imports System.IO

Public NotInheritable Class DossierContentTemplatePolicy
    Public Const BuiltInTemplateFileName As String = "ToC_template2.dotx"
    Public Const UserTemplateFolderName As String = "ContentTemplates"
    Public Const UserTemplateFileName As String = "DossierContent.dotx"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds content folder\Templates\ToC_template2.dotx; a null or blank folder is rejected with
    ''' ArgumentException before any path is combined.
    ''' </summary>
    Public Shared Function GetBuiltInTemplatePath(ByVal applicationContentFolder As String) As String
        If String.IsNullOrWhiteSpace(applicationContentFolder) Then
            Throw New ArgumentException("Application content folder is required.", NameOf(applicationContentFolder))
        End If

        Return Path.Combine(applicationContentFolder, "Templates", BuiltInTemplateFileName)
    End Function

    Public Shared Function GetUserTemplateFolder(ByVal appDataRoot As String) As String
        Return UserDataStoragePolicy.GetSiblingFolder(appDataRoot, UserTemplateFolderName)
    End Function

    Public Shared Function GetUserTemplatePath(ByVal appDataRoot As String) As String
        Return Path.Combine(GetUserTemplateFolder(appDataRoot), UserTemplateFileName)
    End Function

    ''' <summary>
    ''' The user copy wins whenever it exists on disk; the built-in path is returned without
    ''' checking that it exists.
    ''' </summary>
    Public Shared Function ResolveActiveTemplatePath(ByVal appDataRoot As String, ByVal applicationContentFolder As String) As String
        Dim userTemplatePath As String = GetUserTemplatePath(appDataRoot)
        If File.Exists(userTemplatePath) Then
            Return userTemplatePath
        End If

        Return GetBuiltInTemplatePath(applicationContentFolder)
    End Function

    Public Shared Function EnsureEditableUserTemplate(
        ByVal appDataRoot As String,
        ByVal applicationContentFolder As String) As String

        ' The built-in file is checked first, so this throws even when a user copy already exists
        ' but the shipped template is missing.
        Dim builtInTemplatePath As String = GetBuiltInTemplatePath(applicationContentFolder)
        If Not File.Exists(builtInTemplatePath) Then
            Throw New FileNotFoundException("The built-in dossier content template was not found.", builtInTemplatePath)
        End If

        Dim userTemplatePath As String = GetUserTemplatePath(appDataRoot)
        ' CreateDirectory does nothing if the folder already exists; copying only when absent,
        ' with overwrite False, keeps edits already made to the user copy.
        Directory.CreateDirectory(Path.GetDirectoryName(userTemplatePath))
        If Not File.Exists(userTemplatePath) Then
            File.Copy(builtInTemplatePath, userTemplatePath, False)
        End If

        Return userTemplatePath
    End Function

    ''' <summary>
    ''' Returns False when there was no user copy; after a True result ResolveActiveTemplatePath
    ''' falls back to the built-in template.
    ''' </summary>
    Public Shared Function RestoreBuiltInTemplate(ByVal appDataRoot As String) As Boolean
        Dim userTemplatePath As String = GetUserTemplatePath(appDataRoot)
        If Not File.Exists(userTemplatePath) Then
            Return False
        End If

        File.Delete(userTemplatePath)
        Return True
    End Function

    Public Shared Function IsUsingUserTemplate(ByVal appDataRoot As String) As Boolean
        Return File.Exists(GetUserTemplatePath(appDataRoot))
    End Function
End Class
