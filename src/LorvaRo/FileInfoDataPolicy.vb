' Classifies rows of file-info data tables. It parses node GUID text, decides whether a row's
' ShowInUI cell counts as shown, and collects the distinct node ids linked by a given NextPrev
' kind. GetRelationNodeIds relies on TryParseNodeId, so only text that forms a valid GUID is
' returned. IsShownInUi hands the cell to IsShownInUiValue, which accepts booleans, numbers and
' text.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.Guid

Public Module FileInfoDataPolicy

    Private Const ShowInUiColumnName As String = "ShowInUI"

    Public Function TryParseNodeId(ByVal value As String, ByRef nodeId As System.Guid) As Boolean
        Return System.Guid.TryParse(If(value, "").Trim(), nodeId)
    End Function

    ''' <summary>
    ''' A missing row, table or ShowInUI column reads as not shown instead of throwing.
    ''' </summary>
    Public Function IsShownInUi(ByVal row As DataRow) As Boolean
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(ShowInUiColumnName) Then
            Return False
        End If

        Return IsShownInUiValue(row(ShowInUiColumnName))
    End Function

    ''' <summary>
    ''' Values that can't be read fall back to False. A DateTime or Char hits the caught
    ''' InvalidCastException, and text such as "yes" passes neither parse below.
    ''' </summary>
    Public Function IsShownInUiValue(ByVal value As Object) As Boolean
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return False
        End If

        If TypeOf value Is Boolean Then
            Return DirectCast(value, Boolean)
        End If

        If TypeOf value Is IConvertible AndAlso Not TypeOf value Is String Then
            Try
                Return Convert.ToBoolean(value, CultureInfo.InvariantCulture)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                Return False
            End Try
        End If

        Dim text As String = Convert.ToString(value, CultureInfo.InvariantCulture)
        If String.IsNullOrWhiteSpace(text) Then
            Return False
        End If

        Dim boolValue As Boolean
        If Boolean.TryParse(text, boolValue) Then
            Return boolValue
        End If

        ' Text that is not a boolean word is read as an integer, so "1" and "-2" mean shown and
        ' "0" means hidden.
        Dim intValue As Integer
        If Integer.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, intValue) Then
            Return intValue <> 0
        End If

        Return False
    End Function

    Public Function GetRelationNodeIds(ByVal source As DataTable, ByVal relationKind As String) As List(Of String)
        Dim result As New List(Of String)()

        If source Is Nothing OrElse Not source.Columns.Contains("NodeId") OrElse Not source.Columns.Contains("NextPrev") OrElse String.IsNullOrWhiteSpace(relationKind) Then
            Return result
        End If

        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In source.Rows
            If String.Equals(Convert.ToString(row("NextPrev")).Trim(), relationKind.Trim(), StringComparison.OrdinalIgnoreCase) Then
                Dim nodeId As String = Convert.ToString(row("NodeId")).Trim()
                Dim parsedNodeId As System.Guid
                ' Duplicates are found by canonical GUID form, so a braced and an unbraced
                ' spelling of one GUID count once. The first spelling seen is kept as its trimmed
                ' text, lowercased, braces included.
                If TryParseNodeId(nodeId, parsedNodeId) AndAlso seen.Add(parsedNodeId.ToString("D")) Then
                    result.Add(nodeId.ToLowerInvariant())
                End If
            End If
        Next

        Return result
    End Function

End Module
