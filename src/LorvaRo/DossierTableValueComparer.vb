' Decides whether two cell values hold the same integer. A null or DBNull value equals only
' another missing value. When both sides convert to 0 or 1, they are compared as booleans.
' Anything else is compared after Int64 conversion with the invariant culture.
Imports System.Globalization

''' <summary>Политика сравнения составных значений табличных файлов по лудовым возможностям SQLite.</summary>
Public NotInheritable Class DossierTableValueComparer
    Private Sub New()
    End Sub

    Public Shared Function NumericValuesAreEqual(leftValue As Object, rightValue As Object) As Boolean
        Dim leftMissing = IsMissing(leftValue)
        Dim rightMissing = IsMissing(rightValue)
        ' Returns True only when both values are missing, and False when just one is.
        If leftMissing OrElse rightMissing Then Return leftMissing AndAlso rightMissing
        If IsPossibleBoolean(leftValue) AndAlso IsPossibleBoolean(rightValue) Then
            Return ToBooleanValue(leftValue) = ToBooleanValue(rightValue)
        End If
        Return Convert.ToInt64(leftValue, CultureInfo.InvariantCulture) = Convert.ToInt64(rightValue, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ToBooleanValue(value As Object) As Boolean
        ' Strings go through Int64 because Convert.ToBoolean accepts only "True" or "False" text
        ' and would reject "1".
        If TypeOf value Is String Then Return Convert.ToInt64(value, CultureInfo.InvariantCulture) <> 0
        Return Convert.ToBoolean(value, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function IsMissing(value As Object) As Boolean
        Return value Is Nothing OrElse Convert.IsDBNull(value)
    End Function

    Private Shared Function IsPossibleBoolean(value As Object) As Boolean
        If IsMissing(value) Then Return False
        ' A value that cannot be read as an integer, such as "abc", throws here before any
        ' comparison is made.
        Dim numericValue = Convert.ToInt64(value, CultureInfo.InvariantCulture)
        Return numericValue = 0 OrElse numericValue = 1
    End Function
End Class
