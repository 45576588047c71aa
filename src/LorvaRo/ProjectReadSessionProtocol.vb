''' <summary>
''' Contrato de nombres para los locks transaccionales de lectura por sesión.
''' Se separa del resto de la UI para poder cubrirlo con pruebas automáticas.
''' </summary>
Public NotInheritable Class ProjectReadSessionProtocol
    Public Const LockFilePrefix As String = "read-session-"
    Public Const LockFileExtension As String = ".lock"
    Public Const OwnerFileExtension As String = ".json"
    ''' <summary>
    ''' This pattern matches every name GetLockFileName builds, "read-session-*.lock".
    ''' </summary>
    Public Const LockFileSearchPattern As String = LockFilePrefix & "*" & LockFileExtension

    Private Sub New()
    End Sub

    Public Shared Function GetLockFileName(sessionId As String) As String
        Return LockFilePrefix & NormalizeSessionId(sessionId) & LockFileExtension
    End Function

    Public Shared Function GetOwnerFileName(sessionId As String) As String
        Return LockFilePrefix & NormalizeSessionId(sessionId) & OwnerFileExtension
    End Function

    ''' <summary>
    ''' This works only because the lock and owner files share one base name and differ by
    ''' extension.
    ''' </summary>
    Public Shared Function GetOwnerPathFromLockPath(lockPath As String) As String
        Return System.IO.Path.ChangeExtension(lockPath, OwnerFileExtension)
    End Function

    ''' <summary>
    ''' Every GUID form TryParse accepts becomes the lowercase hyphenated "D" form, so one
    ''' session always gets the same file names. Null or non-GUID input throws.
    ''' </summary>
    Private Shared Function NormalizeSessionId(sessionId As String) As String
        Dim parsedSessionId As Guid
        If Not Guid.TryParse(If(sessionId, String.Empty), parsedSessionId) Then
            Throw New ArgumentException("A valid session GUID is required.", NameOf(sessionId))
        End If

        Return parsedSessionId.ToString("D")
    End Function
End Class
