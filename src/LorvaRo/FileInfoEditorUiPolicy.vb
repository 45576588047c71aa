' Decides which property-grid fields may be edited on a file node versus a section node. It uses
' two fixed, case-insensitive name sets that the shared constructor fills once. IsEditable picks
' the set by node kind, while HasSpecialEditor ignores node kind and reports any name in either
' set or FileOperationType.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

Public NotInheritable Class FileInfoEditorUiPolicy

    Private Sub New()
    End Sub

    Private Shared ReadOnly EditableFileFields As HashSet(Of String)
    Private Shared ReadOnly EditableSectionFields As HashSet(Of String)

    Shared Sub New()
        EditableFileFields = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "FileName",
            "DossierFileId",
            "DossierAddDate",
            "SequenceInGuid",
            "SequenceExGuid",
            "ReplacedNodeID",
            "MainCTDNum"}
        EditableSectionFields = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "FileName",
            "ActiveSubstanceName",
            "AuxiliarySubstanceName",
            "DrugProductName",
            "IndicationText",
            "AttributeMnf"}
    End Sub

    Public Shared Function IsEditable(ByVal fieldName As String, ByVal isFile As Boolean, ByVal isFileByImageIndex As Boolean) As Boolean
        ' Names are trimmed and matched ignoring case, so " filename " matches FileName; a blank
        ' name or Nothing is never editable.
        Dim normalizedFieldName As String = (If(fieldName, String.Empty)).Trim()
        If normalizedFieldName.Length = 0 Then
            Return False
        End If

        ' FileOperationType is tested before the node kind, so whether it can be edited depends
        ' only on isFileByImageIndex, even when isFile is False.
        If String.Equals(normalizedFieldName, "FileOperationType", StringComparison.OrdinalIgnoreCase) Then
            Return isFileByImageIndex
        End If

        If isFile Then
            Return EditableFileFields.Contains(normalizedFieldName)
        End If

        Return EditableSectionFields.Contains(normalizedFieldName)
    End Function

    Public Shared Function HasSpecialEditor(ByVal fieldName As String) As Boolean
        Dim normalizedFieldName As String = (If(fieldName, String.Empty)).Trim()
        Return EditableFileFields.Contains(normalizedFieldName) OrElse
               EditableSectionFields.Contains(normalizedFieldName) OrElse
               String.Equals(normalizedFieldName, "FileOperationType", StringComparison.OrdinalIgnoreCase)
    End Function

End Class
