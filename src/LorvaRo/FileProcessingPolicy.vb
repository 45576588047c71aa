' Plans and gates batch file-processing operations and finds stored index hashes that are no
' longer wanted. BuildExecutionPlan applies the fixed ExecutionOrder to whatever was selected.
' CanRun reports whether the current project state allows an operation and gives a reason code
' when it does not. FindStaleIndexHashes compares existing hashes against desired ones after
' NormalizeHashes trims them and drops blanks.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Linq

Public NotInheritable Class FileProcessingPolicy

    Private Sub New()
    End Sub

    ''' <summary>
    ''' This array is the only source of run order; any kind absent from it is dropped by
    ''' BuildExecutionPlan.
    ''' </summary>
    Private Shared ReadOnly ExecutionOrder As FileProcessingOperationKind() = {
        FileProcessingOperationKind.CountPages,
        FileProcessingOperationKind.CalculateFileSizes,
        FileProcessingOperationKind.SynchronizePdfIndex,
        FileProcessingOperationKind.ExtractDoclingText,
        FileProcessingOperationKind.MarkForDeletion,
        FileProcessingOperationKind.UnmarkDeletion,
        FileProcessingOperationKind.CheckIntegrity
    }

    Public Shared Function BuildExecutionPlan(ByVal selectedOperations As IEnumerable(Of FileProcessingOperationKind)) As List(Of FileProcessingOperationKind)
        ' The set collapses duplicates and Nothing becomes empty, so {CheckIntegrity, CountPages,
        ' CountPages} plans as CountPages then CheckIntegrity.
        Dim selected As New HashSet(Of FileProcessingOperationKind)(If(selectedOperations, Enumerable.Empty(Of FileProcessingOperationKind)()))
        Return ExecutionOrder.Where(Function(operationKind) selected.Contains(operationKind)).ToList()
    End Function

    Public Shared Function CanRun(ByVal operationKind As FileProcessingOperationKind,
                                  ByVal projectIsOpen As Boolean,
                                  ByVal projectIsReadOnly As Boolean,
                                  ByVal projectHasFolder As Boolean,
                                  ByVal selectedScopeAvailable As Boolean,
                                  ByRef reasonCode As String) As Boolean
        ' Checks run in a fixed order and the first failure wins. A read-only project asked for
        ' MarkForDeletion without a selection reports "read_only", not "selected_scope_required".
        reasonCode = ""
        If Not projectIsOpen Then
            reasonCode = "project_required"
            Return False
        End If
        ' CheckIntegrity is the only kind allowed on a read-only project.
        If projectIsReadOnly AndAlso Not operationKind = FileProcessingOperationKind.CheckIntegrity Then
            reasonCode = "read_only"
            Return False
        End If
        If (operationKind = FileProcessingOperationKind.SynchronizePdfIndex OrElse
            operationKind = FileProcessingOperationKind.ExtractDoclingText) AndAlso
           Not projectHasFolder Then
            reasonCode = "saved_project_required"
            Return False
        End If
        If (operationKind = FileProcessingOperationKind.MarkForDeletion OrElse
            operationKind = FileProcessingOperationKind.UnmarkDeletion) AndAlso
           Not selectedScopeAvailable Then
            reasonCode = "selected_scope_required"
            Return False
        End If
        Return True
    End Function

    Public Shared Function FindStaleIndexHashes(ByVal existingHashes As IEnumerable(Of String),
                                                ByVal desiredHashes As IEnumerable(Of String)) As List(Of String)
        ' Example: existing {" A1 ", "b2", "B2", ""} against desired {"a1"}. The blank is dropped,
        ' A1 is trimmed and removed by a case-insensitive match, and only one of b2/B2 is kept,
        ' giving ["b2"], sorted ignoring case.
        Dim desiredSet As New HashSet(Of String)(NormalizeHashes(desiredHashes), StringComparer.OrdinalIgnoreCase)
        Return NormalizeHashes(existingHashes).
            Where(Function(existingHash) Not desiredSet.Contains(existingHash)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            OrderBy(Function(existingHash) existingHash, StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    Private Shared Iterator Function NormalizeHashes(ByVal values As IEnumerable(Of String)) As IEnumerable(Of String)
        For Each value As String In If(values, Enumerable.Empty(Of String)())
            Dim normalized As String = (If(value, "")).Trim()
            If Not normalized = "" Then
                Yield normalized
            End If
        Next
    End Function

End Class
