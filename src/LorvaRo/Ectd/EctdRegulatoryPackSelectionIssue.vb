' Holds the identifying fields and the error code and message of a regulatory pack selection that
' was rejected, all as immutable strings.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Ectd

    ''' <summary>
    ''' Safe correlation snapshot для rejected selected regulatory pack.
    ''' </summary>
    Public NotInheritable Class EctdRegulatoryPackSelectionIssue

        Friend Sub New(profileId As String,
                       packId As String,
                       packVersion As String,
                       manifestSha256 As String,
                       errorCode As String,
                       message As String)
            ' Every argument is turned from Nothing into an empty string, so consumers can read
            ' any property without null checks. The values go straight into the auto-property
            ' backing fields because the properties are read-only.
            _ProfileId = If(profileId, String.Empty)
            _PackId = If(packId, String.Empty)
            _PackVersion = If(packVersion, String.Empty)
            _ManifestSha256 = If(manifestSha256, String.Empty)
            _ErrorCode = If(errorCode, String.Empty)
            _Message = If(message, String.Empty)
        End Sub

        Public ReadOnly Property ProfileId As String
        Public ReadOnly Property PackId As String
        Public ReadOnly Property PackVersion As String
        Public ReadOnly Property ManifestSha256 As String
        Public ReadOnly Property ErrorCode As String
        Public ReadOnly Property Message As String

    End Class

End Namespace
