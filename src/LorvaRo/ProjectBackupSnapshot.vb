' Summarizes a project backup: its sequence states and its counts of pending new, replace and
' delete operations.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Linq

Public NotInheritable Class ProjectBackupSnapshot

    Public Property Sequences As New List(Of ProjectBackupSequenceState)
    Public Property NewCount As Integer
    Public Property ReplaceCount As Integer
    Public Property DeleteCount As Integer

    Public ReadOnly Property PendingOperationCount As Integer
        Get
            Return NewCount + ReplaceCount + DeleteCount
        End Get
    End Property

    ''' <summary>
    ''' Gives the highest Number in the list, not the last item added, and Nothing when there are no
    ''' sequences.
    ''' </summary>
    Public ReadOnly Property LastSequenceNumber As Integer?
        Get
            If Sequences.Count = 0 Then
                Return Nothing
            End If

            Return Sequences.Max(Function(item) item.Number)
        End Get
    End Property

End Class
