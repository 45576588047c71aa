Option Strict On

Imports System.IO

''' <summary>
''' Politique applicative pour l'exclusion des fichiers techniques Word.
''' </summary>
Public NotInheritable Class WordSourceFilePolicy

    Private Const OfficeOwnerFilePrefix As String = "~$"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Indique si le chemin correspond à un fichier verrou Office.
    ''' </summary>
    Public Shared Function IsOfficeOwnerFile(filePath As String) As Boolean
        Dim fileName As String = Path.GetFileName(filePath)
        ' A path with no file name part is never treated as a lock file.
        Return Not String.IsNullOrEmpty(fileName) AndAlso
               fileName.StartsWith(OfficeOwnerFilePrefix, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Calcule le chemin du fichier verrou Office associé au document.
    ''' </summary>
    Public Shared Function GetOwnerFilePath(documentPath As String) As String
        Dim fileName As String = Path.GetFileName(documentPath)
        Dim directoryPath As String = Path.GetDirectoryName(documentPath)
        ' Returns an empty string for a name of two characters or fewer, or a path ending in a
        ' separator.
        If String.IsNullOrEmpty(fileName) OrElse fileName.Length <= OfficeOwnerFilePrefix.Length Then
            Return String.Empty
        End If

        ' Replaces the first two characters instead of prefixing, so "Rapport.docx" becomes
        ' "~$pport.docx".
        Dim ownerFileName As String = OfficeOwnerFilePrefix & fileName.Substring(OfficeOwnerFilePrefix.Length)
        ' A bare file name gets a bare, relative result.
        If String.IsNullOrEmpty(directoryPath) Then
            Return ownerFileName
        End If

        Return Path.Combine(directoryPath, ownerFileName)
    End Function

End Class
