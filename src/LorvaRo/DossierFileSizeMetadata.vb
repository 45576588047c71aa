' Holds shared helpers for a file-size field kept as a Long byte count. They check for missing
' text values, format and parse bytes with the invariant culture, and build a two-decimal megabyte
' string.
Imports System.Globalization

Public NotInheritable Class DossierFileSizeMetadata
    Public Const FieldName As String = "FileSizeBytes"
    Public Const SubItemIndex As Integer = 41

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property StorageDataType As Type
        Get
            Return GetType(Long)
        End Get
    End Property

    Public Shared Function NeedsCalculation(ByVal sizeMegabytes As String, ByVal sizeBytes As String) As Boolean
        ' Recalculation is needed if either value is null, empty or whitespace, so both must be
        ' present to skip it.
        Return String.IsNullOrWhiteSpace(sizeMegabytes) OrElse
               String.IsNullOrWhiteSpace(sizeBytes)
    End Function

    Public Shared Function FormatBytes(ByVal sizeBytes As Long) As String
        Return sizeBytes.ToString(CultureInfo.InvariantCulture)
    End Function

    Public Shared Function TryParseBytes(ByVal value As String, ByRef sizeBytes As Long) As Boolean
        Return Long.TryParse(value,
                             NumberStyles.Integer,
                             CultureInfo.InvariantCulture,
                             sizeBytes) AndAlso
               sizeBytes >= 0
    End Function

    Public Shared Function FormatMegabytes(ByVal sizeBytes As Long) As String
        ' Divides in Decimal by 1048576, which is 1024 squared; for example, 1572864 bytes gives
        ' "1.50".
        Return (CDec(sizeBytes) / CDec(1048576)).ToString("0.00", CultureInfo.InvariantCulture)
    End Function
End Class
