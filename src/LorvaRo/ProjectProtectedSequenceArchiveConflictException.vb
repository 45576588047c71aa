Imports System.IO

''' <summary>
''' The submission XML and an archived copy disagree. Reason is one of the policy's codes:
''' different_content, wrong_sequence, stored_changed, multiple_records or missing_file.
''' </summary>
Friend NotInheritable Class ProjectProtectedSequenceArchiveConflictException
    Inherits IOException

    Public Sub New(reason As String, sourcePath As String, storedPath As String)
        MyBase.New("Protected sequence XML conflicts with its archive (" & reason & "): source " & sourcePath & "; stored " & storedPath)
        Me.Reason = If(reason, String.Empty)
        Me.SourcePath = If(sourcePath, String.Empty)
        Me.StoredPath = If(storedPath, String.Empty)
    End Sub

    Public ReadOnly Property Reason As String
    Public ReadOnly Property SourcePath As String
    Public ReadOnly Property StoredPath As String
End Class
