Option Strict On
Option Explicit On

''' <summary>
''' Reads the section structure out of the tree rows it edits.
''' </summary>
Friend NotInheritable Class DossierStructureEditSession
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Trimmed text of a cell. A missing row, a missing column, Nothing or DBNull all give "".
    ''' </summary>
    Public Shared Function TextOf(row As DataRow, columnName As String) As String
        If row Is Nothing OrElse row.Table Is Nothing OrElse String.IsNullOrEmpty(columnName) OrElse Not row.Table.Columns.Contains(columnName) Then
            Return String.Empty
        End If
        Dim value = row(columnName)
        If value Is Nothing OrElse Convert.IsDBNull(value) Then Return String.Empty
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture).Trim()
    End Function
End Class
