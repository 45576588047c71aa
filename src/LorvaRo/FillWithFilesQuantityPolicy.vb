' Reads a user-typed file count and accepts only invariant-culture integers above zero.
Option Strict On
Option Explicit On

Imports System.Globalization

Public Module FillWithFilesQuantityPolicy

    Public Function TryParsePositiveQuantity(ByVal value As String, ByRef quantity As Integer) As Boolean
        ' Quantity is set to zero first, so callers see 0 for Nothing, "abc", "0" or "-3".
        quantity = 0

        Dim parsedQuantity As Integer
        If Not Integer.TryParse(If(value, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, parsedQuantity) OrElse parsedQuantity <= 0 Then
            Return False
        End If

        quantity = parsedQuantity
        Return True
    End Function

End Module
