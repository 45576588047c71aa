' Holds a grid's column order, per-column widths and three display flags, with icon and status
' shown by default.
Option Strict Off
Option Explicit On

Public NotInheritable Class BranchGridLayoutSnapshot
    Public Property ColumnDisplayOrder As New List(Of String)
    ''' <summary>
    ''' The ordinal comparer matches keys case-sensitively, so "Name" and "name" get separate
    ''' widths.
    ''' </summary>
    Public Property ColumnWidths As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    Public Property ShowIcon As Boolean = True
    Public Property ShowStatus As Boolean = True
    Public Property ShowSystemCode As Boolean
End Class
