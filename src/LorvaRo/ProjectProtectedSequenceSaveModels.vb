' Plain data carriers for a protected sequence save. The request is what
' ProjectProtectedSequenceArchivePolicy.Inspect reads, alongside a bundle of caller-supplied
' delegates. The result holds the chosen folder and XML paths plus flags for which steps happened.
Imports System
Imports System.Collections.Generic

Friend NotInheritable Class ProjectProtectedSequenceSaveRequest
    Public Sub New(projectFolder As String, sourceXmlPath As String, sequenceNumber As Integer)
        ' Null paths become empty strings, so consumers such as Inspect can pass them to Path
        ' methods without null checks.
        Me.ProjectFolder = If(projectFolder, String.Empty)
        Me.SourceXmlPath = If(sourceXmlPath, String.Empty)
        Me.SequenceNumber = sequenceNumber
    End Sub

    Public ReadOnly Property ProjectFolder As String
    Public ReadOnly Property SourceXmlPath As String
    Public ReadOnly Property SequenceNumber As Integer
End Class

Friend NotInheritable Class ProjectProtectedSequenceSaveCallbacks
    Public Property Checkpoint As Action
    Public Property SetSaveProgress As Action
    Public Property RegisterXml As Action(Of String, Integer)
    ''' <summary>
    ''' Returns the same record type that Inspect scans for reuse candidates. None of these
    ''' delegates has a default, so any left unset stays Nothing.
    ''' </summary>
    Public Property GetRegisteredXml As Func(Of IEnumerable(Of ProjectProtectedSequenceArchiveRecord))
    Public Property RollbackXmlRegistration As Action(Of String, Integer)
    Public Property RefreshTreeSnapshot As Action(Of DataTable)
    Public Property WriteHistory As Action(Of String, String)
    Public Property Committed As Action(Of ProjectProtectedSequenceSaveResult)
End Class

Friend NotInheritable Class ProjectProtectedSequenceSaveResult
    ''' <summary>
    ''' String members start empty rather than Nothing, while the Boolean flags start False until
    ''' set.
    ''' </summary>
    Public Property SequenceFolderName As String = String.Empty
    Public Property SequenceFolderPath As String = String.Empty
    Public Property TargetXmlPath As String = String.Empty
    Public Property SourceXmlProcessed As Boolean
    Public Property XmlCopied As Boolean
    Public Property XmlReused As Boolean
    Public Property HtmlCopied As Boolean
    Public Property SignatureCopied As Boolean
    Public Property HistoryMessage As String = String.Empty
    Public Property HistoryEventCode As String = String.Empty
End Class
