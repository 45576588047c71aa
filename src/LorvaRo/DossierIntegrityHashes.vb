''' <summary>
''' Holds four hash strings, and CountMissing reports how many of them are null, empty or
''' whitespace, from 0 to 4; Md5 is counted separately from LegacyMd5 even though it is declared
''' after the method.
''' </summary>
Public NotInheritable Class DossierIntegrityHashes
    Public Property LegacyMd5 As String = String.Empty

    Public Property Sha1 As String = String.Empty

    Public Property Sha256 As String = String.Empty

    Public Function CountMissing() As Integer
        Dim missingHashes As Integer = 0
        If String.IsNullOrWhiteSpace(LegacyMd5) Then
            missingHashes += 1
        End If

        If String.IsNullOrWhiteSpace(Sha1) Then
            missingHashes += 1
        End If

        If String.IsNullOrWhiteSpace(Sha256) Then
            missingHashes += 1
        End If

        If String.IsNullOrWhiteSpace(Md5) Then
            missingHashes += 1
        End If

        Return missingHashes
    End Function

    Public Property Md5 As String = String.Empty
End Class
