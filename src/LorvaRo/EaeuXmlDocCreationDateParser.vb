' Parses a document creation date written in one of three exact invariant-culture layouts and
' returns only its calendar date; blank or unmatched text raises FormatException.
Imports System.Globalization

Public NotInheritable Class EaeuXmlDocCreationDateParser
    Private Shared ReadOnly SupportedFormats() As String = {
        "yyyy-MM-dd",
        "yyyy-MM-dd'T'HH:mm:ss",
        "yyyy-MM-dd'T'HH:mm:ss.FFFFFFF"
    }

    Private Sub New()
    End Sub

    Public Shared Function Parse(value As String) As Date
        Dim parsed As Date
        If String.IsNullOrWhiteSpace(value) OrElse
           Not Date.TryParseExact(value.Trim(), SupportedFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
            Throw New FormatException(String.Format(CultureInfo.InvariantCulture, "DocCreationDate '{0}' is not a supported EAEU XML date.", If(value, String.Empty)))
        End If

        ' Drops the time of day, so both timestamp layouts yield midnight of the parsed day.
        Return parsed.Date
    End Function
End Class
