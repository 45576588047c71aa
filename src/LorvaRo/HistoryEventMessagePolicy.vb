' Builds the history-log texts recorded when an XML export finishes or a project is loaded, and
' rejects a blank path with ArgumentException.
Option Strict On
Option Explicit On

Imports System

Public Module HistoryEventMessagePolicy

    Public Function BuildXmlExportCompletedMessage(ByVal exportPath As String) As String
        If String.IsNullOrWhiteSpace(exportPath) Then
            Throw New ArgumentException("Export path is required.", "exportPath")
        End If

        ' The path is split so the message names the file and its folder separately; a bare name
        ' such as "out.xml" gives an empty folder part.
        Dim exportFileName As String = IO.Path.GetFileName(exportPath)
        Dim exportDirectory As String = IO.Path.GetDirectoryName(exportPath)
        Return "XML export completed. File: " & exportFileName & ". Saved to: " & exportDirectory
    End Function

    Public Function BuildProjectLoadedMessage(ByVal sourcePath As String, ByVal loadingBackupVersion As Boolean) As String
        If String.IsNullOrWhiteSpace(sourcePath) Then
            Throw New ArgumentException("Project load source path is required.", "sourcePath")
        End If

        Dim message As String = If(loadingBackupVersion, "Project loaded from backup: ", "Project loaded from: ")
        Return message & sourcePath
    End Function

End Module
